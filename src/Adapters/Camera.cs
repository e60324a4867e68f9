/*
 * Holds the camera settings record, applies config changes live through the optional Toolkit or
 * once at start without it, reports whether a text box has focus, and patches game methods while
 * logging the outcome. Watch uses the Toolkit path only when the plugin with ToolkitGuid is
 * loaded. If Toolkit's types or members can't be resolved, Watch falls back to a single guarded
 * apply. IsTyping remembers a missing Typing in a static flag, so the warning is logged once and
 * later calls return false at once. PatchKit writes through a settable Log delegate and caps
 * repeated failure lines for each label.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using BepInEx.Configuration;
using BepInEx.Unity.IL2CPP;
using Camera.Core;
using ExiledToolkit;
using HarmonyLib;
using Logger = BepInEx.Logging.Logger;

namespace Camera.Adapters;

/// <summary>Plain, UI-free copy of the camera settings: snapping, mouse drag, view limits, key speeds and keys.</summary>
internal sealed record CameraSettings(
    SnapToggles Snap, bool IsRotateOn, DragButton MouseButton, float MouseSensitivity,
    bool IsMouseXInverted, bool IsMouseYInverted, bool IsRotateAllowedInBuildMode,
    ViewLimits Limits, KeySpeeds Speeds, float SmoothingRate, float ScrollSpeed,
    KeyChoice RotateLeftKey, KeyChoice RotateRightKey, KeyChoice TiltUpKey, KeyChoice TiltDownKey,
    KeyChoice RaiseKey, KeyChoice LowerKey, KeyChoice ResetKey, bool DoesCenterKeyResetView);

internal static class OptionalLive
{
    /// <summary>
    /// Matched against the keys of the loaded plugins, so it must equal Toolkit's plugin GUID
    /// exactly.
    /// </summary>
    public const string ToolkitGuid = "com.dev.survivallog.exiledtoolkit";
    public const string MissingNote = "Exiled's Toolkit is not installed, so settings are read once at start. Install Toolkit 0.4.0 or newer to change settings in game without a restart.";

    /// <summary>
    /// Looked up on every call rather than cached.
    /// </summary>
    public static bool IsToolkitInstalled => IL2CPPChainloader.Instance.Plugins.ContainsKey(ToolkitGuid);

    /// <summary>
    /// Runs <paramref name="apply"/> now, and again whenever <paramref name="entry"/>
    /// changes. Without Toolkit, runs it once now, exactly like reading the config at start.
    /// </summary>
    public static void Watch<T>(ConfigEntry<T> entry, Action<T> apply) =>
        Watch(() => apply(entry.Value), entry);

    /// <summary>
    /// Every entry is handed to Toolkit, so a change to any one of them reruns the whole apply.
    /// </summary>
    public static void Watch(Action apply, params ConfigEntryBase[] entries)
    {
        // The && order means Toolkit code is never reached when the plugin isn't loaded.
        if (IsToolkitInstalled && TryWatchWithToolkit(apply, entries)) return;
        ApplyOnce(apply);
    }

    private static bool TryWatchWithToolkit(Action apply, ConfigEntryBase[] entries)
    {
        // True only after Toolkit accepted the watch. Exceptions other than the four caught kinds
        // propagate to the caller.
        try { WatchWithToolkit(apply, entries); return true; }
        catch (Exception exception) when (exception is TypeLoadException or MissingMethodException or FileNotFoundException or FileLoadException)
        {
            Log.Value.LogWarning("Exiled's Toolkit is older than 0.4.0, so settings are read once at start: " + exception.Message);
            return false;
        }
    }

    /// <summary>
    /// Whether focus is in a text box right now, from Toolkit's `Typing`, so the keys
    /// can be ignored while typing. False without Toolkit (nothing
    /// knows) or with a Toolkit too old to have `Typing`, which the log says once.
    /// </summary>
    public static bool IsTyping()
    {
        // Once the flag is set, the try is skipped entirely on every later call.
        if (_isTypingUnavailable || !IsToolkitInstalled) return false;
        try { return ReadTypingWithToolkit(); }
        catch (Exception exception) when (exception is TypeLoadException or MissingMemberException or FileNotFoundException or FileLoadException)
        {
            // Set before logging, so the warning appears once even though IsTyping may be called
            // every frame.
            _isTypingUnavailable = true;
            Log.Value.LogWarning("Exiled's Toolkit is older than 0.12.0, so the mod's keys also work while typing in a text box: " + exception.Message);
            return false;
        }
    }

    /// <summary>
    /// Created on first use, so no log source exists unless a warning or error is written. Falls
    /// back to "Settings" when the assembly has no name.
    /// </summary>
    private static readonly Lazy<BepInEx.Logging.ManualLogSource> Log =
        new(() => Logger.CreateLogSource(typeof(OptionalLive).Assembly.GetName().Name ?? "Settings"));

    private static bool _isTypingUnavailable;

    // Toolkit's types are only resolved when these method bodies are compiled, so no-inline
    // keeps the call inside the try and a missing member catchable.
    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool ReadTypingWithToolkit() => Typing.IsActive;

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static void WatchWithToolkit(Action apply, ConfigEntryBase[] entries) =>
        LiveSettings.Watch(apply, entries);

    private static void ApplyOnce(Action apply)
    {
        // Catches everything so that one failing setting is logged and doesn't stop the other
        // settings from applying at start.
        try { apply(); }
        catch (Exception exception) { Log.Value.LogError("could not apply a setting: " + exception); }
    }
}

/// <summary>Patches one method with named hooks, logging the outcome instead of throwing.</summary>
internal static class PatchKit
{
    /// <summary>
    /// Defaults to a no-op, so nothing is logged until a caller assigns a sink.
    /// </summary>
    public static Action<string> Log { get; set; } = _ => { };

    public static bool Patch(Harmony harmony, Type hooks, Type type, string method,
        string? prefix = null, string? postfix = null, string? finalizer = null,
        string done = "", string consequence = "")
    {
        try
        {
            // A null hook name becomes a null HarmonyMethod, and the transpiler slot is always
            // null. Any exception from the method lookup or from patching lands in the catch
            // below.
            harmony.Patch(AccessTools.Method(type, method),
                prefix is null ? null : new HarmonyMethod(hooks, prefix),
                postfix is null ? null : new HarmonyMethod(hooks, postfix),
                null, finalizer is null ? null : new HarmonyMethod(hooks, finalizer));
            // Called even when done is left at its empty default.
            Log(done);
            return true;
        }
        catch (Exception exception)
        {
            // The consequence text tells the reader what stops working without this hook.
            Log($"could not hook {type.Name}.{method}, {consequence}: {exception.Message}");
            return false;
        }
    }

    public static void Fail(string doing, Exception exception)
    {
        // The same exception can come back every frame; a couple of identical lines is all a person needs to see.
        int count = FailuresByDoing.GetValueOrDefault(doing) + 1;
        // For example, the third failure for one label logs "logged 3 of 3", and the fourth and
        // later only raise the count.
        FailuresByDoing[doing] = count;
        if (count <= MaxLoggedFailures)
            Log($"failed {doing} (logged {count} of {MaxLoggedFailures}): {exception}");
    }

    private const int MaxLoggedFailures = 3;

    /// <summary>
    /// Keyed by the exact doing text and never cleared, so the cap applies for the whole session.
    /// </summary>
    private static readonly Dictionary<string, int> FailuresByDoing = new();
}
