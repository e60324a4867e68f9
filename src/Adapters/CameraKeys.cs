/*
 * Resolves the camera's seven keys once from the settings, drops any key that clashes with fixed
 * UI keys, another add-on's keys, the middle-mouse drag or any game bind, and logs what is left.
 * Apply hooks HotKeyManager.Update with NoteHotKeyState, which runs SetUpOnce, records each frame
 * whether the game has input switched off or a key is being rebound, and stamps center-key
 * presses. The game's binds are read through the GameKeys cache, which is cleared by the
 * SaveSetting hook and by Use. Keys that follow a game action read the current bind on every
 * query, so a rebind changes them without a new setup. The camera code then asks Held, IsResetDown
 * and the keyboard and mouse checks each frame.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Camera.Core;
using GameCore.HotUpdate;
using GameCore.HotUpdate.Battle.Show;
using GameCore.HotUpdate.ReduxUI;
using Il2CppInterop.Runtime;
using UnityEngine;

namespace Camera.Adapters;

/// <summary>The camera's own keys, resolved against the game's binds and the keys others use.</summary>
internal static partial class CameraKeys
{
    /// <summary>Time Control's config, read for the keys it takes.</summary>
    private const string TimeControlConfigFile = "com.dev.survivallog.timecontrol.cfg";

    /// <summary>Keys that are never handed to the camera, and who uses them.</summary>
    private static readonly (KeyCode Key, string User)[] AlwaysTaken =
    {
        (KeyCode.W, "the game's camera pan keys"),
        (KeyCode.A, "the game's camera pan keys"),
        (KeyCode.S, "the game's camera pan keys"),
        (KeyCode.D, "the game's camera pan keys"),
        (KeyCode.P, "the game's photo mode key"),
        (KeyCode.Escape, "closing menus"),
        (KeyCode.Return, "confirming menus"),
        (KeyCode.KeypadEnter, "confirming menus"),
        (KeyCode.F6, "another Survival Log mod"),
        (KeyCode.F7, "another Survival Log mod"),
        (KeyCode.F8, "another Survival Log mod"),
        (KeyCode.F9, "another Survival Log mod"),
        (KeyCode.F10, "another Survival Log mod"),
        (KeyCode.F11, "another Survival Log mod"),
        (KeyCode.F12, "another Survival Log mod"),
        (KeyCode.Mouse0, "clicking in the game"),
        (KeyCode.Mouse1, "clicking in the game"),
        (KeyCode.LeftShift, "a modifier key other mods read"),
        (KeyCode.RightShift, "a modifier key other mods read"),
        (KeyCode.LeftControl, "a modifier key other mods read"),
        (KeyCode.RightControl, "a modifier key other mods read"),
    };

    /// <summary>
    /// Set by Apply and Use; SetUpOnce does nothing while it is null.
    /// </summary>
    private static CameraSettings _settings;
    /// <summary>
    /// Starts as a no-op so logging before Apply cannot throw.
    /// </summary>
    private static Action<string> _log = _ => { };
    /// <summary>
    /// Each key field stays null when the key is off: not configured, rotation disabled, clashing,
    /// or setup failed.
    /// </summary>
    private static ModKey _rotateLeft;
    private static ModKey _rotateRight;
    private static ModKey _tiltUp;
    private static ModKey _tiltDown;
    private static ModKey _raise;
    private static ModKey _lower;
    private static ModKey _reset;
    /// <summary>
    /// Set before resolving, so a setup that throws leaves the keys off rather than retrying every
    /// frame.
    /// </summary>
    private static bool _isSetUp;
    /// <summary>
    /// The game's native field for the action being rebound, found by Apply.
    /// </summary>
    private const string ListeningActionField = "_listeningAction";
    private static nint _listeningActionClass;
    private static int _listeningActionOffset = -1;

    /// <summary>
    /// Game binds are fetched through ReadGameKey; Apply marks the cache watched only if the
    /// SaveSetting hook was installed.
    /// </summary>
    private static readonly KeyBinds GameKeys = new KeyBinds(ReadGameKey);
    /// <summary>
    /// Filled from the HotKeyManager.Update hook and read by AreHotKeysFree.
    /// </summary>
    private static readonly HotKeyGate HotKeys = new HotKeyGate();

    /// <summary>When the center key last asked the camera to follow.</summary>
    public static float CenterPressedAt { get; private set; } = float.NegativeInfinity;

    /// <summary>
    /// Each PatchKit.Patch call carries what works when the hook takes and what happens instead
    /// when it does not.
    /// </summary>
    public static void Apply(HarmonyLib.Harmony harmony, CameraSettings settings, Action<string> log)
    {
        _settings = settings;
        _log = log;
        FindListeningActionField();
        PatchKit.Patch(harmony, typeof(CameraKeys), typeof(HotKeyManager), "Update", null, nameof(NoteHotKeyState), null,
            "camera keys wait while the game has input switched off or a key is being rebound",
            "the camera keys may also fire while the game has input switched off or a key is being rebound");
        // IsWatched holds whether the SaveSetting hook was installed, which decides whether cached
        // binds can be trusted until the next Forget.
        GameKeys.IsWatched = PatchKit.Patch(harmony, typeof(CameraKeys), typeof(SettingManager), "SaveSetting", null, nameof(ForgetGameKeys), null,
            "the game's key settings are read once and again after each change",
            "the game's key settings are read every frame a camera key is held");
    }

    /// <summary>
    /// Only the settings and the cached binds change; _isSetUp stays set, so keys resolved earlier
    /// are kept.
    /// </summary>
    public static void Use(CameraSettings settings)
    {
        _settings = settings;
        GameKeys.Forget();
    }

    public static void ForgetGameKeys()
    {
        GameKeys.Forget();
    }

    /// <summary>
    /// KeyBinds works in ints, so the action and the returned key are cast both ways.
    /// </summary>
    private static int ReadGameKey(int action)
    {
        return (int)HotKeyManager.Bind((HotKeyAction)action);
    }

    private static KeyCode GameKey(HotKeyAction action)
    {
        return (KeyCode)GameKeys.KeyFor((int)action);
    }

    public static void SetUpOnce()
    {
        CameraSettings settings = _settings;
        if (_isSetUp || settings is null)
        {
            return;
        }
        _isSetUp = true;
        try
        {
            bool rotateOn = settings.IsRotateOn;
            // Rotate keys fall back to the game's rotate binds; tilt, raise, lower and reset fall
            // back to Insert, Delete, PageUp, PageDown and Home.
            ModKey[] resolved =
            {
                rotateOn ? Resolve("RotateLeftKey", settings.RotateLeftKey, KeyCode.None, HotKeyAction.RotateCameraLeft) : null,
                rotateOn ? Resolve("RotateRightKey", settings.RotateRightKey, KeyCode.None, HotKeyAction.RotateCameraRight) : null,
                rotateOn ? Resolve("TiltUpKey", settings.TiltUpKey, KeyCode.Insert, null) : null,
                rotateOn ? Resolve("TiltDownKey", settings.TiltDownKey, KeyCode.Delete, null) : null,
                Resolve("RaiseKey", settings.RaiseKey, KeyCode.PageUp, null),
                Resolve("LowerKey", settings.LowerKey, KeyCode.PageDown, null),
                Resolve("ResetKey", settings.ResetKey, KeyCode.Home, null),
            };
            // Null entries (rotation off, or a key set to none) are skipped so they never enter
            // the clash check.
            var keys = new List<ModKey>(resolved.Length);
            foreach (ModKey key in resolved)
            {
                if (key != null)
                {
                    keys.Add(key);
                }
            }
            // A key dropped by KeepUsable is missing from the dictionary, so its field is set to
            // null.
            Dictionary<string, ModKey> usable = KeepUsable(keys, Taken(settings));
            _rotateLeft = usable.GetValueOrDefault("RotateLeftKey");
            _rotateRight = usable.GetValueOrDefault("RotateRightKey");
            _tiltUp = usable.GetValueOrDefault("TiltUpKey");
            _tiltDown = usable.GetValueOrDefault("TiltDownKey");
            _raise = usable.GetValueOrDefault("RaiseKey");
            _lower = usable.GetValueOrDefault("LowerKey");
            _reset = usable.GetValueOrDefault("ResetKey");
            _log("camera keys: " + Describe(usable));
        }
        catch (Exception e)
        {
            // Any failure, including Find throwing, ends here with every key field still null.
            _log("could not set up the camera keys, so they are off (mouse turning still works): " + e.Message);
        }
    }

    /// <summary>
    /// Null keys count as not held; reset is left out because it acts once per press through
    /// IsResetDown.
    /// </summary>
    public static HeldKeys Held()
    {
        return new HeldKeys(IsHeld(_rotateLeft), IsHeld(_rotateRight), IsHeld(_tiltUp), IsHeld(_tiltDown), IsHeld(_raise), IsHeld(_lower));
    }

    public static bool HasRotateKey => _rotateLeft != null || _rotateRight != null;

    /// <summary>
    /// GetKeyDown is true only in the frame the key goes down, so holding reset fires it once.
    /// </summary>
    public static bool IsResetDown()
    {
        return _reset != null && IsDown(_reset.Current);
    }

    /// <summary>
    /// The center key is always the game's CenterCamera bind and is not checked against the clash
    /// list.
    /// </summary>
    public static bool IsCenterDown()
    {
        return IsDown(GameKey(HotKeyAction.CenterCamera));
    }

    /// <summary>
    /// Checks run cheapest first; by the SnapRules call the mode and press are already true, so the
    /// outcome rests on photo mode being off and the keyboard being free.
    /// </summary>
    public static bool IsCenterFollowAsk(CameraManager camera)
    {
        bool inDefaultMode = camera._cameraMode_k__BackingField == default(CameraMode);
        if (!inDefaultMode)
        {
            return false;
        }
        bool pressed = IsCenterDown();
        if (!pressed)
        {
            return false;
        }
        return SnapRules.IsCenterKeyFollowAsk(pressed, !camera._isPhotoMode && IsKeyboardFree(camera), inDefaultMode);
    }

    /// <summary>
    /// Every condition must hold; &amp;&amp; stops at the first block, so later reads such as the
    /// web layer are skipped once an earlier one fails.
    /// </summary>
    public static bool IsKeyboardFree(CameraManager camera)
    {
        return AreHotKeysFree()
            && !camera.isKeyboardMoveBlocked
            && !camera.isRebindListening
            && !HotKeyManager.IsUGUIInputFocused()
            && !IsWebPageTakingKeys()
            && !OptionalLive.IsTyping()
            && !ContainerTabHotKey.IsAnyPanelOpen();
    }

    /// <summary>
    /// With no ReduxUISystem instance created the answer is false; a read that throws is reported
    /// and also counts as not taking keys.
    /// </summary>
    private static bool IsWebPageTakingKeys()
    {
        try
        {
            ReduxUISystem system = BaseSingleton<ReduxUISystem>.IsInstanceCreated ? BaseSingleton<ReduxUISystem>.Instance : null;
            WebUILayer layer = system is null ? null : system.GetWebUILayer();
            return layer is not null && layer.IsKeyboardEnabled;
        }
        catch (Exception e)
        {
            PatchKit.Fail("reading whether a menu takes keys", e);
            return false;
        }
    }

    /// <summary>
    /// Fewer checks than the keyboard: text focus, the keyboard-move block and the web layer do not
    /// stop mouse turning.
    /// </summary>
    public static bool IsMouseFree(CameraManager camera)
    {
        return AreHotKeysFree() && !camera.isRebindListening && !ContainerTabHotKey.IsAnyPanelOpen();
    }

    /// <summary>
    /// While HotKeys needs no frame the keys are free; otherwise the current frame count decides.
    /// </summary>
    private static bool AreHotKeysFree()
    {
        return !HotKeys.NeedsFrame || HotKeys.IsFree(Time.frameCount);
    }

    /// <summary>
    /// Finds the game's native field that holds the action whose key is being rebound, which the
    /// managed side of HotKeyManager does not show. Without it, that check stays off.
    /// </summary>
    private static void FindListeningActionField()
    {
        string missing = $"could not find HotKeyManager.{ListeningActionField}, so the camera keys also work while a key is being rebound";
        try
        {
            _listeningActionClass = Il2CppClassPointerStore<HotKeyManager>.NativeClassPtr;
            IntPtr field = IL2CPP.GetIl2CppField(_listeningActionClass, ListeningActionField);
            if (field == IntPtr.Zero)
            {
                _log(missing);
                return;
            }
            _listeningActionOffset = (int)IL2CPP.il2cpp_field_get_offset(field);
        }
        catch (Exception e)
        {
            _log(missing + ": " + e.Message);
        }
    }

    /// <summary>
    /// Whether the game's key settings wait for a key: the listening field holds an action.
    /// </summary>
    private static bool IsRebindingAKey(HotKeyManager manager)
    {
        return _listeningActionOffset >= 0 && Marshal.ReadIntPtr(manager.Pointer + _listeningActionOffset) != IntPtr.Zero;
    }

    /// <summary>
    /// Runs with every HotKeyManager.Update, which is also where setup first happens once settings
    /// exist.
    /// </summary>
    private static void NoteHotKeyState(HotKeyManager __instance)
    {
        SetUpOnce();
        try
        {
            if (!__instance._isInputDisabled && !IsRebindingAKey(__instance))
            {
                HotKeys.NoteFree();
            }
            else
            {
                HotKeys.NoteBlocked(Time.frameCount);
            }
        }
        catch (Exception e)
        {
            // A failed read counts as free, so a broken check cannot switch the camera keys off
            // for good.
            HotKeys.NoteFree();
            PatchKit.Fail("reading whether the game takes keys", e);
        }
        NoteCenterPress();
    }

    /// <summary>
    /// Runs only when the Snap setting says only the center key follows.
    /// </summary>
    private static void NoteCenterPress()
    {
        CameraSettings settings = _settings;
        if (settings is null || !settings.Snap.OnlyCenterKeyFollows)
        {
            return;
        }
        try
        {
            // anyKeyDown is a cheap gate before looking up the camera.
            if (!Input.anyKeyDown)
            {
                return;
            }
            CameraManager camera = WorldCamera.Existing();
            if (camera is null)
            {
                return;
            }
            if (IsCenterFollowAsk(camera))
            {
                // Unscaled time, so the stamp is unaffected by the game's time scale.
                CenterPressedAt = Time.unscaledTime;
            }
        }
        catch (Exception e)
        {
            PatchKit.Fail("reading the center key", e);
        }
    }

    /// <summary>
    /// None turns the key off; Game follows the given game action. Other names parse
    /// case-insensitively, and IsDefined rejects numbers with no KeyCode, e.g. "9999". An unknown
    /// name such as "Foo" gives RaiseKey PageUp, but RotateLeftKey the game's RotateCameraLeft
    /// bind, with a log line either way.
    /// </summary>
    private static ModKey Resolve(string setting, KeyChoice choice, KeyCode fallback, HotKeyAction? gameAction)
    {
        switch (choice.Kind)
        {
            case KeyChoiceKind.None:
                return null;
            case KeyChoiceKind.Game:
                return new ModKey(setting, KeyCode.None, gameAction);
            default:
                if (Enum.TryParse(choice.Name, true, out KeyCode key) && Enum.IsDefined(key) && key != KeyCode.None)
                {
                    return new ModKey(setting, key, null);
                }
                ModKey substitute = gameAction.HasValue
                    ? new ModKey(setting, KeyCode.None, gameAction.Value)
                    : new ModKey(setting, fallback, null);
                _log($"{setting} '{choice.Name}' is not a Unity key name, using {substitute.Describe()}");
                return substitute;
        }
    }

    /// <summary>
    /// Keys go to KeyClash as ints with their game action; each verdict is mapped back to its
    /// ModKey by setting name.
    /// </summary>
    private static Dictionary<string, ModKey> KeepUsable(List<ModKey> keys, List<TakenKey> taken)
    {
        var wanted = new List<WantedKey>(keys.Count);
        foreach (ModKey key in keys)
        {
            wanted.Add(new WantedKey(key.Setting, (int)key.Current, (int?)key.GameAction));
        }
        var usable = new Dictionary<string, ModKey>();
        foreach (KeyVerdict verdict in KeyClash.Check(wanted, taken))
        {
            ModKey key = Find(keys, verdict.Setting);
            if (verdict.IsUsable)
            {
                usable[verdict.Setting] = key;
            }
            else
            {
                // No ClashesWith means the key resolved to no key at all, as when it follows a
                // game action the game leaves unbound.
                _log(verdict.ClashesWith == null
                    ? $"{verdict.Setting} has no key (the game gives {key.GameAction} none), so it is off: set a key name in the config"
                    : $"{verdict.Setting} {key.Describe()} is already used by {verdict.ClashesWith}, so it is off: pick another key in the config");
            }
        }
        return usable;
    }

    /// <summary>
    /// Throws for a verdict naming a setting not passed in, which lands in SetUpOnce's catch and
    /// leaves all keys off.
    /// </summary>
    private static ModKey Find(List<ModKey> keys, string setting)
    {
        foreach (ModKey key in keys)
        {
            if (key.Setting == setting)
            {
                return key;
            }
        }
        throw new InvalidOperationException("no camera key for " + setting);
    }

    /// <summary>
    /// Gives e.g. "RaiseKey PageUp, LowerKey PageDown", or "none" when every key was dropped.
    /// </summary>
    private static string Describe(Dictionary<string, ModKey> usable)
    {
        if (usable.Count == 0)
        {
            return "none";
        }
        var text = new StringBuilder();
        foreach (ModKey key in usable.Values)
        {
            if (text.Length > 0)
            {
                text.Append(", ");
            }
            text.Append(key.Setting).Append(' ').Append(key.Describe());
        }
        return text.ToString();
    }

    /// <summary>
    /// Fixed keys, the other add-on's keys, Mouse2 when rotation drags with the middle button, then
    /// every game bind; only the game binds carry their action number.
    /// </summary>
    private static List<TakenKey> Taken(CameraSettings settings)
    {
        var taken = new List<TakenKey>(AlwaysTaken.Length + 64);
        foreach ((KeyCode key, string user) in AlwaysTaken)
        {
            taken.Add(new TakenKey((int)key, user, null));
        }
        taken.AddRange(TimeControlTaken());
        if (settings.IsRotateOn && settings.MouseButton == DragButton.Middle)
        {
            taken.Add(new TakenKey((int)KeyCode.Mouse2, "the Rotate.MouseButton drag", null));
        }
        // Every HotKeyAction value is tried, and a None bind takes nothing.
        foreach (HotKeyAction action in Enum.GetValues(typeof(HotKeyAction)))
        {
            try
            {
                KeyCode key = GameKey(action);
                if (key != KeyCode.None)
                {
                    taken.Add(new TakenKey((int)key, $"the game's {action} key", (int)action));
                }
            }
            catch (Exception)
            {
                // A bind the game cannot read takes no key.
            }
        }
        return taken;
    }

    /// <summary>
    /// Defaults are used when the file is missing or unreadable; an unparsable pause name takes no
    /// key, an unparsable center name takes G.
    /// </summary>
    private static IEnumerable<TakenKey> TimeControlTaken()
    {
        TimeControlKeyNames names = TimeControlKeyNames.Defaults;
        try
        {
            string path = Path.Combine(BepInEx.Paths.ConfigPath, TimeControlConfigFile);
            if (File.Exists(path))
            {
                names = TimeControlKeys.Read(File.ReadAllLines(path));
            }
        }
        catch (Exception e)
        {
            _log("could not read Time Control's keys, so Space and G are kept free for it: " + e.Message);
        }
        KeyCode pause = ParseKeyName(names.PauseToggleKey, KeyCode.None);
        KeyCode center = ParseKeyName(names.CenterCameraKey, KeyCode.G);
        var taken = new List<TakenKey>();
        if (pause != KeyCode.None)
        {
            taken.Add(new TakenKey((int)pause, "Time Control's pause key", null));
        }
        if (center != KeyCode.None)
        {
            taken.Add(new TakenKey((int)center, "Time Control's center camera key", null));
        }
        return taken;
    }

    /// <summary>
    /// Case-insensitive; unlike Resolve it does not check IsDefined, and "None" yields None, which
    /// the caller drops.
    /// </summary>
    private static KeyCode ParseKeyName(string name, KeyCode fallback)
    {
        return Enum.TryParse(name, true, out KeyCode key) ? key : fallback;
    }

    private static bool IsHeld(ModKey key)
    {
        if (key == null)
        {
            return false;
        }
        // Current is read on every call, so a key following a game action picks up a rebind at
        // once.
        KeyCode current = key.Current;
        return current != KeyCode.None && Input.GetKey(current);
    }

    private static bool IsDown(KeyCode key)
    {
        return key != KeyCode.None && Input.GetKeyDown(key);
    }

    /// <summary>A camera key: a fixed key, or whatever the game binds to an action.</summary>
    private sealed record ModKey(string Setting, KeyCode Fixed, HotKeyAction? GameAction)
    {
        public KeyCode Current => GameAction is { } action ? GameKey(action) : Fixed;

        /// <summary>
        /// A fixed key prints as e.g. "PageUp"; a game-bound key as its current bind and the
        /// action, e.g. "Q (the game's RotateCameraLeft key)".
        /// </summary>
        public string Describe()
        {
            if (GameAction is not { } action)
            {
                return Fixed.ToString();
            }
            return $"{Current} (the game's {action} key)";
        }
    }
}
