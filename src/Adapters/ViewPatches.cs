/*
 * Turns, tilts, raises and zooms the game's camera by writing its own view into the game's camera
 * objects, one world at a time. CaptureBase stores the follow camera's rotation and the game's
 * zooms as a base. ForgetWorld drops that base and every cached rotation before a new world
 * starts, once BeforeInitialize has put the game's angle back. Key input, mouse-drag pixels and
 * scroll notches collect in static fields; ReadInput turns them into a ViewPush and ClearMouse
 * zeroes them. The follow camera takes the view through its rotation and the offset written after
 * each RebuildFollowOffset; the free camera is orbited by the change between its held view and the
 * new one.
 */
using System;
using Camera.Core;
using Cinemachine;
using GameCore.HotUpdate;
using GameCore.HotUpdate.Battle.Show;
using GameCore.Scripts;
using HarmonyLib;
using Il2CppInterop.Runtime;
using UnityEngine;
using UnityEngine.EventSystems;

namespace Camera.Adapters;

/// <summary>
/// Drives the camera's view for a connected game.
/// </summary>
/// <remarks>
/// The game rebuilds the follow offset from its own base offset, so the view's offset is written
/// after each rebuild, and the free camera is orbited by the change in view.
///
/// The remembered default is the camera's own rotation so that it can be restored before the
/// next world starts.
/// </remarks>
internal static partial class ViewPatches
{
    /// <summary>
    /// Used to cap the integration step for when input is coming
    /// from frame stutters and window moves/resizes.
    /// </summary>
    private const float MaxStepSeconds = 0.1f;

    /// <summary>
    /// Uses <see cref="PointerEventData.button"/> numbering: left=0, right=1, middle=2.
    /// </summary>
    private const int RightButton = 1;

    /// <summary>
    /// Uses <see cref="PointerEventData.button"/> numbering: left=0, right=1, middle=2.
    /// </summary>
    private const int MiddleButton = 2;

    /// <summary>
    /// The user settings, replaced by <see cref="Use"/>.
    /// </summary>
    private static CameraSettings _settings;

    /// <summary>
    /// Integrates per-frame push to a grounded value.
    /// </summary>
    private static ViewDriver _driver = new(ViewLimits.From(0f, 25f, 85f, 0f, 0f, 1f, 1f), 0f);

    /// <summary>
    /// Writes to the camera group of the game log.
    /// </summary>
    private static Action<string> _log = _ => { };

    /// <summary>
    /// The game's camera rotation, captured from the follow camera and restored before the next world starts.
    /// </summary>
    private static Quaternion _baseRotation = Quaternion.identity;

    /// <summary>
    /// The downward angle of <see cref="_baseRotation"/>, in degrees.
    /// Captured the same way.
    /// </summary>
    private static float _basePitch = float.NaN;

    /// <summary>
    /// Tells if <see cref="_baseRotation"/> and <see cref="_followTransform"/> are valid.
    /// Set in <see cref="CaptureBase"/>, cleared in <see cref="ForgetWorld"/>.
    /// </summary>
    private static bool _hasBase;

    /// <summary>
    /// The native pointer of the object <see cref="_baseRotation"/> was captured off, since the
    /// managed wrapper of the same object may differ between calls.
    /// </summary>
    private static IntPtr _followCameraPointer;

    /// <summary>
    /// Caches the turn of each view, for a world.
    /// </summary>
    private static readonly ViewMemo<Quaternion> Turns = new();

    /// <summary>
    /// Caches the full rotation of each view, for a world.
    /// </summary>
    private static readonly ViewMemo<Quaternion> Rotations = new();

    /// <summary>
    /// The object whose rotation was captured as the base.
    /// </summary>
    private static Component _follow;

    /// <summary>
    /// Caches <see cref="_follow"/>-s <see cref="Transform"/>.
    /// </summary>
    private static Transform _followTransform;

    /// <summary>
    /// The zoom the game set for the player view. <c>NaN</c> until read.
    /// </summary>
    private static float _defaultFollowFov = float.NaN;

    /// <summary>
    /// The zoom the game set for the free view. <c>NaN</c> until read.
    /// </summary>
    private static float _defaultFreeFov = float.NaN;

    /// <summary>
    /// The view whose offset the follow transposer currently holds: <see langword="null"/> until
    /// <see cref="AfterRebuildFollowOffset"/> has run.
    /// </summary>
    private static View? _offsetApplied;

    /// <summary>
    /// The view whose turn the free camera currently holds, or <see langword="null"/> when it is not known.
    /// </summary>
    private static View? _freeApplied;

    /// <summary>
    /// The mode last seen, so that repeated sets of the same mode do not count.
    /// </summary>
    private static CameraMode? _lastMode;

    /// <summary>
    /// The camera manager last seen.
    /// </summary>
    static CameraManager _lastCamera;

    /// <summary>
    /// The view whose rotation the follow camera currently holds. Reset by <see cref="ForgetWorld"/>.
    /// </summary>
    private static View _rotationApplied = View.Default;

    /// <summary>
    /// Tells when the views should be taken out of the hands of their main systems (typing or game menu).
    /// </summary>
    private static Suspension _suspension = Suspension.Hard;

    /// <summary>
    /// Used to remember if right click drag was held at the same time as the camera is
    /// configured to rotate on it, so that the start, the moves and the end
    /// all use the same decision.
    /// </summary>
    private static bool _isMouseRotating;

    /// <summary>
    /// The mouse movement that drags put this frame, accumulated straight in pixels.
    /// </summary>
    private static float _mouseX, _mouseY;

    /// <summary>
    /// Scroll wheel notches, accumulated since they were last used.
    /// </summary>
    private static float _scrollNotches;

    /// <summary>
    /// Hooks the game's camera, its mode changes, the scroll wheel and, when turning is on, its rotate input and mouse drags.
    /// </summary>
    /// <param name="harmony">comes from Plugin.Load, used to hook into the game's code.</param>
    /// <param name="settings">from where user settings are read.</param>
    /// <param name="log">used to write the camera group of game log file.</param>
    public static void Apply(Harmony harmony, CameraSettings settings, Action<string> log)
    {
        // A fresh ViewDriver is built here, unlike Use, which keeps the existing driver and its
        // current view.
        _settings = settings;
        _log = log;
        _driver = new ViewDriver(settings.Limits, settings.SmoothingRate);

        // The Update postfix gates every hook below except CarryFollowZoom. When Update cannot be
        // hooked, the offset, mode, scroll, rotate and drag hooks are all left out.
        var didCameraPatch = PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), "Update",
            null, nameof(AfterCameraUpdate),
            null, "free camera hooked", "the camera cannot be turned, tilted or raised");
        if (didCameraPatch)
        {
            // After the game rebuilds its follow offset, AfterRebuildFollowOffset writes the
            // turned offset over the one the game just built.
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), nameof(CameraManager.RebuildFollowOffset),
                null, nameof(AfterRebuildFollowOffset),
                null, "follow offset hooked", "the camera turns in place instead of around your character");

            // Initialize gets a prefix, so the game's angle is restored and the old world's state
            // dropped before the new world's camera is set up.
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), nameof(CameraManager.Initialize),
                nameof(BeforeInitialize), null,
                null, "a new world starts from the game's view", "a turned view may carry into the next world");
            // This is a postfix, so the mode it notes is the one SetCameraMode actually left in
            // place.
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), nameof(CameraManager.SetCameraMode),
                null, nameof(AfterSetCameraMode),
                null, "free mode follows the turned view", "looking at another floor may jump when the view is turned");
            // ScrollZoom is a prefix that can skip OnScrollWheel, so the notches it takes are not
            // also used by the game's lens zoom.
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), nameof(CameraManager.OnScrollWheel),
                nameof(ScrollZoom), null,
                null, "the scroll wheel moves the camera in and out", "the scroll wheel keeps the game's lens zoom");
        }

        if (didCameraPatch && settings.IsRotateOn)
        {
            // Holds the game's own rotate input, so the rotate keys turn only this camera
            // instead of turning it twice per frame.
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), "ReadCameraYawInput",
                nameof(SkipGameYawInput), null, null,
                "the game's own rotate keys drive this camera instead", "the game's rotate keys turn the camera twice");
        }

        // The three drag hooks need a button to read. With DragButton.None they are not added, and
        // every drag stays with the game.
        if (didCameraPatch && settings.IsRotateOn && settings.MouseButton != DragButton.None)
        {
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraTouch), "OnBeginDrag",
                nameof(BeginMouseRotate), null, null,
                $"{settings.MouseButton} mouse drag turns the camera", "the mouse cannot turn the camera");
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraTouch), "OnDrag",
                nameof(MouseRotate), null, null,
                "mouse drag hooked", "the mouse cannot turn the camera");
            PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraTouch), "OnEndDrag",
                nameof(EndMouseRotate), null, null,
                "mouse drag end hooked", "releasing the mouse after turning may select what is under it");
        }

        // Carries the follow zoom over to the free view when the game tells the camera to keep
        // following while it already follows.
        PatchKit.Patch(harmony, typeof(ViewPatches), typeof(CameraManager), nameof(CameraManager.SetCameraMode),
            nameof(CarryFollowZoom), null,
            null, "the zoom stays put when the game tells the camera to keep following",
            "the zoom may jump back when your character takes stairs or a ladder");

    }

    /// <summary>
    /// Replaces the settings, and the limits and smoothing rate of the view.
    /// </summary>
    public static void Use(CameraSettings settings)
    {
        // Only the settings and the driver's limits and smoothing change; the driver's current
        // view is kept. The hooks Apply chose stay as they were, so turning rotation on or picking
        // a drag button here adds no hooks. IsRotateButton does read the new MouseButton at once.
        _settings = settings;
        _driver.Use(settings.Limits, settings.SmoothingRate);
    }

    /// <summary>
    /// The frame, after the game's own camera update: takes the game's base when there is none or
    /// the follow camera changed, steps the view from this frame's input, and puts it on the follow
    /// camera and, in free view, on the free camera.
    /// </summary>
    /// <param name="__instance">the world's camera manager.</param>
    private static void AfterCameraUpdate(CameraManager __instance)
    {
        try
        {
            _lastCamera = __instance;
            var settings = _settings;
            var follow = __instance.FollowCamera;
            if (!_hasBase || follow.Pointer != _followCameraPointer)
            {
                CaptureBase(__instance, follow);
            }

            _suspension = Suspensions.Of(Flags(__instance), settings.IsRotateAllowedInBuildMode);
            var deltaTime = Math.Min(Time.deltaTime, MaxStepSeconds);
            var (push, isResetAsked) = ReadInput(__instance, settings, deltaTime);
            ClearMouse();
            var view = _driver.Step(push, isResetAsked, _suspension, _basePitch, deltaTime);
            if (isResetAsked)
            {
                RestoreZoom(__instance);
            }

            ApplyToFollowCamera(__instance, view);
            if (__instance.cameraMode == CameraMode.FreeView)
            {
                OrbitFreeCamera(__instance, view);
            }
        }
        catch (Exception e)
        {
            PatchKit.Fail("turning the camera", e);
        }
    }

    /// <summary>
    /// Tells if a Unity object is there: a wrapper whose native object is set.
    /// </summary>
    private static bool IsAlive(Component component)
    {
        return component != null && component.Pointer != IntPtr.Zero;
    }

    /// <summary>
    /// Puts the game's own turn back before its <c>Initialize</c>, then lets the new world start
    /// without this mod's hand on its view.
    /// </summary>
    private static void BeforeInitialize(CameraManager __instance)
    {
        try
        {
            // RestoreGameAngle reads _hasBase, _followCameraPointer and _rotationApplied, all of
            // which ForgetWorld clears, so it has to run first.
            RestoreGameAngle(__instance);
        }
        catch (Exception e)
        {
            PatchKit.Fail("restoring the game's camera angle", e);
        }

        // ForgetWorld sits outside the try, so the world's state is dropped even when restoring
        // the angle threw.
        ForgetWorld();
    }

    /// <summary>
    /// Turns the world's camera back to the turn it had when this mod first held it, so a new world
    /// begins from what the game itself starts with.
    /// </summary>
    /// <param name="camera">the world's camera.</param>
    private static void RestoreGameAngle(CameraManager camera)
    {
        var follow = camera.FollowCamera;
        // The pointer check makes sure the camera being turned back is the very object the base
        // was read from. When no turned view was ever applied, the game's rotation was never
        // changed and is left alone.
        if (_hasBase && follow != null && follow.Pointer == _followCameraPointer &&
            !_rotationApplied.IsDefault)
        {
            follow.transform.rotation = _baseRotation;
        }
    }

    /// <summary>
    /// Voids the remembered default and the sync state so the next frame captures the fresh world's
    /// camera rotation, and the next transition rebuilds the new world's offset.
    /// </summary>
    private static void ForgetWorld()
    {
        // Every field tied to the old world's camera is reset. The saved zooms _defaultFollowFov
        // and _defaultFreeFov are kept until the next CaptureBase overwrites them.
        _hasBase = false;
        _followCameraPointer = IntPtr.Zero;
        _follow = null;
        _followTransform = null;
        // The caches are dropped because each cached rotation is built from _baseRotation, which
        // the next capture replaces.
        Turns.Forget();
        Rotations.Forget();
        CameraKeys.ForgetGameKeys();
        _basePitch = float.NaN;
        _rotationApplied = View.Default;
        _offsetApplied = null;
        _freeApplied = null;
        _lastMode = null;
        // Suspension goes back to Hard, so BeginMouseRotate and ScrollZoom refuse input until it
        // is set to None again.
        _suspension = Suspension.Hard;
        _isMouseRotating = false;
        // Mouse and scroll input gathered in the old world is discarded, so it cannot turn or zoom
        // the new one.
        ClearMouse();
        _driver.Forget();
    }

    /// <summary>
    /// Captures the follow camera's rotation and the game's zooms as this world's base.
    /// </summary>
    /// <param name="camera">the world's camera used to read the player view's default zoom level.</param>
    /// <param name="follow">the object whose rotation is captured.</param>
    private static void CaptureBase(CameraManager camera, Component follow)
    {
        var target = follow.transform;

        // Captured first: ForgetWorld wipes _followTransform, so a call order mistake would lose this capture.
        var rotation = target.rotation;
        // eulerAngles.x lies in [0, 360).
        var pitch = rotation.eulerAngles.x;
        ForgetWorld();
        // The pitch is kept signed, in (-180, 180], for the pitch clamp,
        // while the rotation is kept as the game had it.
        _baseRotation = rotation;
        // For example, an angle of 350 becomes -10, while 30 stays 30.
        _basePitch = pitch > 180f ? pitch - 360f : pitch;
        // The native pointer is kept, rather than the managed wrapper, for the comparison in
        // RestoreGameAngle.
        _followCameraPointer = follow.Pointer;
        _follow = follow;
        _followTransform = target;
        // Both zooms come from the game's target values, so RestoreZoom can put them back later.
        _defaultFollowFov = camera._targetFollowFOV_k__BackingField;
        _defaultFreeFov = camera._targetFreeFOV_k__BackingField;
        // _hasBase is set last, after every base field has been filled.
        _hasBase = true;
        _log($"camera angle read: {_basePitch:0.#} degrees down, zoom {_defaultFollowFov:0.#}");
    }

    /// <summary>
    /// States of the game's camera.
    /// </summary>
    private static CameraFlags Flags(CameraManager camera)
    {
        // The install-plan flag and the plan-mode flag are merged into the last flag, so either
        // mode sets it.
        return new CameraFlags(camera._isPhotoMode, camera._isSubCameraActive_k__BackingField,
            camera.__isDeadZooming_k__BackingField,
            camera._IsInstallPlanMode_k__BackingField || camera.__isPlanModeActive_k__BackingField);
    }

    /// <summary>
    /// Reads the change in currently held keys.
    /// </summary>
    private static (ViewPush, bool) ReadInput(CameraManager camera, CameraSettings settings, float deltaTime)
    {
        var input = ViewPush.None;
        var resetAsked = false;
        if (UnityEngine.Input.anyKey) // skips the read when no key is held at all
        {
            var held = CameraKeys.Held();

            // The reset key, or the centre key when it is set to reset the view, asks for a reset.
            var isResetPressed = UnityEngine.Input.anyKeyDown &&
                                 (CameraKeys.IsResetDown() ||
                                  settings.DoesCenterKeyResetView && CameraKeys.IsCenterDown());
            // In the reset test above, && binds tighter than ||, so the reset key asks for a
            // reset on its own. The center key asks only when DoesCenterKeyResetView is set, and
            // anyKeyDown limits both to the frame a key goes down. Keys, a reset included, are
            // used only while the keyboard is free for the camera, so a reset pressed while typing
            // is dropped, not kept.
            if ((held.IsAny | isResetPressed) && CameraKeys.IsKeyboardFree(camera))
            {
                // Key speeds are scaled by deltaTime. The mouse and scroll amounts below are whole
                // totals for the frame and are not scaled.
                input = ViewInput.FromKeys(held, settings.Speeds, deltaTime);
                resetAsked = isResetPressed;
            }
        }

        if (_mouseX != 0f || _mouseY != 0f)
        {
            // Drag movement is only taken while the mouse is free for the camera.
            if (CameraKeys.IsMouseFree(camera))
            {
                // Drag pixels that arrive while the mouse is not free are simply not added.
                // ReadInput never zeroes the accumulators; ClearMouse does that.
                input += ViewInput.FromMouse(_mouseX, _mouseY, settings.MouseSensitivity,
                    settings.IsMouseXInverted, settings.IsMouseYInverted);
            }
        }

        if (_scrollNotches != 0f)
        {
            // Scroll is added without a mouse-free check, because ScrollZoom already refuses
            // notches while the view is suspended.
            input += ViewInput.FromScroll(_scrollNotches, settings.ScrollSpeed);
        }

        // resetAsked is true only on the frame the reset or center key goes down, with the
        // keyboard free.
        return (input, resetAsked);
    }

    /// <summary>
    /// Drops the input that has accumulated, since a menu or typing swallowed it, or it is used.
    /// </summary>
    private static void ClearMouse()
    {
        _mouseX = 0f;
        _mouseY = 0f;
        _scrollNotches = 0f;
    }

    /// <summary>
    /// Returns both targets to the zoom the game gave them, when it was read.
    /// </summary>
    private static void RestoreZoom(CameraManager camera)
    {
        // NaN means the zoom was never read. A non-finite or non-positive value is never written
        // to the game.
        if (float.IsFinite(_defaultFollowFov) && _defaultFollowFov > 0f)
        {
            camera.targetFollowFOV = _defaultFollowFov;
        }

        if (float.IsFinite(_defaultFreeFov) && _defaultFreeFov > 0f)
        {
            camera.targetFreeFOV = _defaultFreeFov;
        }
    }

    /// <summary>
    /// Turns the follow camera to a view, and has the game rebuild its follow offset when the
    /// offset it holds is for another view.
    /// </summary>
    /// <param name="camera">the world's camera manager.</param>
    /// <param name="view">the view the camera should be brought to.</param>
    private static void ApplyToFollowCamera(CameraManager camera, View view)
    {
        // When both the requested view and the applied one are the default, the game's own
        // rotation is left untouched. Once a turned view has been applied, returning to the
        // default writes Rotation(View.Default) one time and records it, and later frames skip
        // this step.
        if (!view.IsDefault || !_rotationApplied.IsDefault)
        {
            // _followTransform is only set by CaptureBase, so this step needs a captured base.
            _followTransform.rotation = Rotation(view);
            _rotationApplied = view;
        }

        // _offsetApplied starts null, and a null never equals a view, so the first call always
        // rebuilds. After that, a rebuild happens only when the view changed since the last one.
        if (_offsetApplied != view)
        {
            camera.RebuildFollowOffset();
        }
    }

    /// <summary>
    /// Turns the follow offset the game just rebuilt by the current view.
    /// </summary>
    /// <param name="__instance">the world's camera manager.</param>
    private static void AfterRebuildFollowOffset(CameraManager __instance)
    {
        try
        {
            // The driver's current view is used even when the game rebuilt the offset on its own,
            // so the recorded view always matches the offset written.
            var view = _driver.Current;
            // This is recorded before the early return, so a default view or a missing base still
            // counts as applied, and the game's own offset stands.
            _offsetApplied = view;
            if (!_hasBase || view.IsDefault)
            {
                return;
            }

            // The game's peek offset is added after the turned offset and is not turned itself.
            __instance._followTransposer.m_FollowOffset = FollowOffset(__instance, view) + __instance._peekOffset;
        }
        catch (Exception e)
        {
            PatchKit.Fail("turning the follow offset", e);
        }
    }

    /// <summary>
    /// Notes the mode the game has set.
    /// </summary>
    /// <param name="__instance">the world's camera manager.</param>
    private static void AfterSetCameraMode(CameraManager __instance)
    {
        try
        {
            NoteModeChange(__instance.cameraMode);
        }
        catch (Exception e)
        {
            PatchKit.Fail("noting a camera mode change", e);
        }
    }

    /// <summary>
    /// Copies the follow zoom to the free view when the game tells the camera to keep following.
    /// </summary>
    /// <param name="__instance">the world's camera manager.</param>
    /// <param name="__0">the mode being set.</param>
    private static void CarryFollowZoom(CameraManager __instance, CameraMode __0)
    {
        try
        {
            // This prefix runs before SetCameraMode, so cameraMode is still the old mode.
            // ShouldCarry is told whether the new mode is LockPlayer and whether the old one
            // already is.
            if (!FollowZoom.ShouldCarry(__0 == CameraMode.LockPlayer, __instance.cameraMode == CameraMode.LockPlayer))
            {
                return;
            }

            // Both the current and the target free zoom take the follow values, so the free view
            // starts at the follow zoom with no zoom change left to smooth.
            __instance._currentFreeFOV_k__BackingField = __instance._currentFollowFOV_k__BackingField;
            __instance._targetFreeFOV_k__BackingField = __instance._targetFollowFOV_k__BackingField;
        }
        catch (Exception e)
        {
            PatchKit.Fail("keeping the zoom", e);
        }
    }

    /// <summary>
    /// On a real mode change, remembers the free camera as holding the follow camera's view when
    /// the free view starts, and as unknown otherwise.
    /// </summary>
    /// <param name="mode">the mode the game has set.</param>
    private static void NoteModeChange(CameraMode mode)
    {
        // Repeated sets of the same mode leave _freeApplied alone, so what is known about the free
        // camera is not thrown away.
        if (_lastMode == mode)
        {
            return;
        }

        _lastMode = mode;
        // Entering free view assumes the free camera shows the follow camera's current view. Any
        // other mode leaves it unknown until OrbitFreeCamera next runs.
        _freeApplied = mode == CameraMode.FreeView ? _rotationApplied : null;
    }

    /// <summary>
    /// Rotates the free camera by the change in view since it was last moved,
    /// as this is the camera rendered while the game is in free view.
    /// </summary>
    /// <param name="camera">the world's camera manager.</param>
    /// <param name="view">the view the camera should be brought to, grounded this frame.</param>
    private static void OrbitFreeCamera(CameraManager camera, View view)
    {
        // A null _freeApplied never equals a view, so an unknown state falls through to the checks
        // below.
        if (_freeApplied == view)
        {
            return;
        }

        var free = camera._FreeCamera_k__BackingField;
        // A missing free camera is left alone.
        if (!IsAlive(free))
        {
            return;
        }

        // With no known view, the free camera is taken to hold this one already, and nothing
        // moves.
        if (_freeApplied is not { } held)
        {
            _freeApplied = view;
            return;
        }

        // The target position is moved by the change in offset, and the camera with it, so the
        // free view's smoothing has nothing to catch up on.
        var target = camera._targetCameraPosition_k__BackingField;
        // The target shifts by the difference between the new view's follow offset and the held
        // one's, and InsideWorld then clamps it. For example, only a yaw change from 0 to 90 moves
        // the target around the character by the swing of the turned offset.
        var targetPosition = InsideWorld(camera, target + FollowOffset(camera, view) - FollowOffset(camera, held));

        var transform = free.transform;
        camera._targetCameraPosition_k__BackingField = targetPosition;
        // The camera moves by the clamped shift, not the raw one, so it keeps its place relative
        // to the target.
        transform.position += targetPosition - target;
        transform.rotation = Rotation(view);
        _freeApplied = view;
    }

    /// <summary>
    /// Holds a position inside the area the world's own free view stays between.
    /// </summary>
    /// <remarks>
    /// A bound is skipped where the two sides meet the wrong way round.
    /// </remarks>
    /// <param name="camera">the world's camera manager.</param>
    /// <param name="position">the position the camera is being brought to.</param>
    /// <returns>the position, held to the area.</returns>
    private static Vector3 InsideWorld(CameraManager camera, Vector3 position)
    {
        var minimum = camera._minWorldPosition_k__BackingField;
        var maximum = camera._maxWorldPosition_k__BackingField;
        // An axis whose minimum is above its maximum is skipped, and y is never clamped.
        if (minimum.x <= maximum.x)
        {
            position.x = Mathf.Clamp(position.x, minimum.x, maximum.x);
        }

        if (minimum.z <= maximum.z)
        {
            position.z = Mathf.Clamp(position.z, minimum.z, maximum.z);
        }

        return position;
    }

    /// <summary>
    /// The turn a view adds to the game's base rotation, with the pitch about the base camera's
    /// right axis. Cached per view.
    /// </summary>
    /// <param name="view">the view to take the turn of.</param>
    /// <returns>the view's turn alone, without the game's base angle.</returns>
    private static Quaternion Turn(View view)
    {
        // Turn is built from _baseRotation, which is why ForgetWorld clears this cache.
        if (Turns.TryGet(view, out var rotation))
        {
            return rotation;
        }

        // Yaw about the world's up axis, pitch about the base camera's right axis.
        rotation = Quaternion.AngleAxis(view.Yaw, Vector3.up) *
                   Quaternion.AngleAxis(view.Pitch, _baseRotation * Vector3.right);
        // Quaternion products apply right to left, so the pitch is applied first and the yaw after
        // it. The cache means each view's turn is built once per world.
        Turns.Keep(view, rotation);
        return rotation;
    }


    /// <summary>
    /// The camera's full rotation for a view: its turn on top of the game's own base rotation, which
    /// carries the downward angle the game set, so that a view with no turn in it leaves the camera as the
    /// game pitched it. Cached per view.
    /// </summary>
    /// <param name="view">the view to take the rotation of.</param>
    /// <returns>the camera's full rotation, with the game's base angle.</returns>
    private static Quaternion Rotation(View view)
    {
        if (Rotations.TryGet(view, out var rotation))
        {
            return rotation;
        }

        // Turn is multiplied on the left, so it acts after the base rotation, in world axes.
        rotation = Turn(view) * _baseRotation;
        Rotations.Keep(view, rotation);
        return rotation;
    }

    /// <summary>
    /// The follow offset for a view, relative to the character: the game's offset zoomed, turned by the
    /// view and the game's yaw, then raised by the view's height.
    /// </summary>
    /// <param name="camera">the world's camera manager.</param>
    /// <param name="view">the view to take the position of.</param>
    /// <returns>the follow offset, relative to the character.</returns>
    private static Vector3 FollowOffset(CameraManager camera, View view)
    {
        // ZoomOut works as a log scale: 0 keeps the game's distance, ln 2 (about 0.69) doubles it
        // and -0.69 halves it. The scaled offset is turned by the view, then by the game's own
        // yaw. Height is added straight up afterwards, so it is neither zoomed nor turned: Height
        // 2 lifts the camera 2 units whatever the turn.
        return camera._yawRotation * (Turn(view) *
                                      ((camera._baseFollowOffset + camera._gmRaiseOffset) * MathF.Exp(view.ZoomOut)))
               + Vector3.up * view.Height;
    }

    /// <summary>
    /// Stops the game's own rotate input while this mod drives the camera with it.
    /// </summary>
    /// <param name="__instance">the camera manager whose yaw target would take the input.</param>
    /// <returns><see langword="false"/> to skip the game's reading, <see langword="true"/> to run it when no rotate key is bound.</returns>
    private static bool SkipGameYawInput(CameraManager __instance)
    {
        try
        {
            // SetUpOnce is called before HasRotateKey is read, so the key setup exists the first
            // time this prefix runs.
            CameraKeys.SetUpOnce();
            if (!CameraKeys.HasRotateKey)
            {
                return true;
            }

            // Zeroes the yaw target the game's reading would have set.
            __instance._yawTargetDir = 0f;
            // Returning false skips ReadCameraYawInput, so the game does not add its own yaw from
            // the same key press.
            return false;
        }
        catch (Exception e)
        {
            PatchKit.Fail("holding the game's own camera turn", e);
            return true; // a failed check hands rotate back to the game rather than take it away
        }
    }

    /// <summary>
    /// Starts a mouse turn when a drag begins on the rotate button and the camera may be turned.
    /// </summary>
    /// <param name="__instance">the screen's drag handler, driving its own state while this holds the drag.</param>
    /// <param name="__0">the drag's start, which says which button.</param>
    /// <returns><see langword="false"/> to skip the game's own handling.</returns>
    private static bool BeginMouseRotate(CameraTouch __instance, PointerEventData __0)
    {
        try
        {
            if (!IsRotateButton(__0))
            {
                // A drag on any other button, or with no rotate button set, stays entirely with
                // the game.
                return true;
            }

            // Only while a base is captured, nothing suspends the view and the mouse is free for the camera.
            _isMouseRotating = _hasBase && _suspension == Suspension.None && _lastCamera != null &&
                               CameraKeys.IsMouseFree(_lastCamera);
            // The decision is stored for the whole drag, so MouseRotate and EndMouseRotate act
            // only on drags this method took.
            if (!_isMouseRotating)
            {
                return true;
            }

            // Marks the drag as the handler's own start would.
            __instance.isOnDrag = true;
            return false;
        }
        catch (Exception e)
        {
            // A failure leaves no drag held, so the moves and the end that follow go back to the
            // game.
            _isMouseRotating = false;
            PatchKit.Fail("starting a mouse turn", e);
            return true;
        }
    }

    /// <summary>
    /// Reads the drag's movement as this frame's turn, for as long as the turn holds its button.
    /// </summary>
    /// <param name="__instance">the screen's drag handler.</param>
    /// <param name="__0">this frame's event, whose movement is the turn.</param>
    /// <returns><see langword="false"/> to keep the game's own handling off this event.</returns>
    private static bool MouseRotate(CameraTouch __instance, PointerEventData __0)
    {
        try
        {
            if (!_isMouseRotating || !IsRotateButton(__0))
            {
                return true;
            }

            // The game's own handling is skipped so that one movement does not turn the view twice.
            var delta = __0.delta;
            // Pixels accumulate, so several drag events in one frame add up. ReadInput turns the
            // total into a turn, and ClearMouse zeroes it.
            _mouseX += delta.x;
            _mouseY += delta.y;
            // isOnDrag is kept true on each move, as the handler's own drag would keep it.
            __instance.isOnDrag = true;
            return false;
        }
        catch (Exception e)
        {
            PatchKit.Fail("turning with the mouse", e);
            return true;
        }
    }

    /// <summary>
    /// Ends the turn when its button comes up.
    /// </summary>
    /// <param name="__instance">the screen's drag handler, whose drag flag is cleared.</param>
    /// <param name="__0">the event that ended, which says which button came up.</param>
    /// <returns><see langword="false"/> to keep the game from reading an end it never saw a start of.</returns>
    private static bool EndMouseRotate(CameraTouch __instance, PointerEventData __0)
    {
        try
        {
            if (!_isMouseRotating || !IsRotateButton(__0))
            {
                return true;
            }

            // The flag is cleared before returning, so the next drag is decided afresh in
            // BeginMouseRotate.
            _isMouseRotating = false;
            __instance.isOnDrag = false;
            return false;
        }
        catch (Exception e)
        {
            _isMouseRotating = false;
            PatchKit.Fail("ending a mouse turn", e);
            return true;
        }
    }

    /// <summary>
    /// Tells if a drag event is on the button the turn is plugged into.
    /// </summary>
    /// <param name="eventData">the drag's event, examined for its button.</param>
    /// <returns><see langword="true"/> when its button is the one the turn reads.</returns>
    private static bool IsRotateButton(PointerEventData eventData)
    {
        // With _settings null, the switch sees null and takes the default arm. eventData.button is
        // cast to int to match the numbering of RightButton and MiddleButton.
        return _settings?.MouseButton switch
        {
            DragButton.Right => (int)eventData.button == RightButton,
            DragButton.Middle => (int)eventData.button == MiddleButton,
            _ => false, // without a button, a drag is the game's to take
        };
    }

    /// <summary>
    /// Takes the scroll wheel for this camera's zoom instead of the game's lens zoom.
    /// </summary>
    /// <param name="__0">the notches this frame, in the sign the handler uses them in.</param>
    /// <returns><see langword="false"/> so the handler itself does not take the same steps again.</returns>
    private static bool ScrollZoom(float __0)
    {
        try
        {
            // Null settings fail the pattern as well, and hand the wheel to the game.
            if (_settings is not { Limits.CanZoom: true } || !_hasBase || _suspension != Suspension.None)
            {
                return true; // zoom off, no base yet, or the view is suspended
            }

            // Only finite values are added, so one bad value cannot stick in the zoom.
            if (float.IsFinite(__0))
            {
                // Notches add up between uses, so several wheel events within one frame are not
                // lost.
                _scrollNotches += __0;
            }

            // A non-finite value is dropped but still kept from the game, since the wheel belongs
            // to this camera's zoom here.
            return false; // the game's own lens zoom is skipped
        }
        catch (Exception e)
        {
            PatchKit.Fail("zooming the camera", e);
            return true;
        }
    }
}
