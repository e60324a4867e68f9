/*
 * Holds back the game's automatic camera snaps to the player, while still letting through the ones
 * the player or the game needs. Use hooks one prefix on CameraManager.SetCameraMode as the guard.
 * It then wraps the game methods that cause snaps in pairs of Enter and Leave hooks, and each pair
 * records its source in the shared SnapScope while that method runs. When SetCameraMode is called,
 * KeepViewIfSnap asks the scope for the active source and hands it, with the request, to
 * SnapRules.Judge. It skips the game's method only when the verdict is Kept. Camera button presses
 * are timestamped separately, so a recent press can still count as the player asking to follow.
 */
using System;
using Camera.Core;
using GameCore.HotUpdate;
using GameCore.HotUpdate.Battle.Logic;
using GameCore.HotUpdate.Battle.Show;
using GameCore.HotUpdate.ReduxUI;
using HarmonyLib;
using UnityEngine;

namespace Camera.Adapters;

/// <summary>
/// Marks the moments the game snaps the camera to the player, and holds the snap when the toggles say so.
/// </summary>
internal static class SnapPatches
{
    /// <summary>
    /// Remembers which marked moment is running.
    /// </summary>
    private static readonly SnapScope Scope = new();

    /// <summary>
    /// Writes to the file log only; does nothing until <see cref="Use"/> sets it.
    /// </summary>
    private static Action<string> _logFileOnly = _ => { };

    /// <summary>
    /// The time the camera button was last pressed, <c>NegativeInfinity</c> for 'never'.
    /// </summary>
    private static float _buttonPressedAt = float.NegativeInfinity;

    /// <summary>
    /// The snap toggles the guard reads, stored by <see cref="Use"/>.
    /// </summary>
    private static SnapToggles _toggles;

    /// <summary>
    /// Used so we remember not to hook the same set twice.
    /// </summary>
    private static bool _isGuardTried, _isGuardHooked;

    /// <summary>
    /// Used so we remember we should not hook the same set again.
    /// </summary>
    private static bool _areStairsMarked, _isMenuCloseMarked, _isBuildExitMarked, _areCenterKeyMovesMarked;

    /// <summary>
    /// Hooks the snap guard and the moments the toggles need, each at most once.
    /// </summary>
    /// <param name="harmony">comes from Plugin.Load, used to hook into the game's code.</param>
    /// <param name="toggles">from where to read which kinds of snap to keep.</param>
    /// <param name="log">used to write to game log file.</param>
    /// <param name="logFileOnly">same as log, but just written to log file.</param>
    public static void Use(Harmony harmony, SnapToggles toggles, Action<string> log, Action<string> logFileOnly)
    {
        // KeepViewIfSnap and Report read these fields on every call, so a later Use with new
        // toggles changes how hooks already in place behave. Hooks are only ever added here, never
        // removed.
        _toggles = toggles;
        _logFileOnly = logFileOnly;

        // With every toggle off nothing new is hooked, and hooks from an earlier call stay where
        // they are.
        if (!toggles.IsAnyOn)
        {
            log("all automatic camera snaps left as the game has them");
            return;
        }

        // _isGuardTried is set before patching, so a guard hook that failed is not retried on
        // later calls. _isGuardHooked keeps the result for those calls.
        if (!_isGuardTried)
        {
            _isGuardTried = true;
            _isGuardHooked = PatchKit.Patch(harmony, typeof(SnapPatches), typeof(CameraManager),
                nameof(CameraManager.SetCameraMode), nameof(KeepViewIfSnap), null, null,
                "camera snap guard hooked",
                "the camera still snaps to your character on stairs, after menus and after build mode");
        }

        // Without the guard, the marks below would only record sources that nothing reads, so none
        // of them are hooked.
        if (!_isGuardHooked)
        {
            return;
        }

        // OnlyCenterKeyFollows forces the stairs, menu-close and build-exit marks on, whatever
        // their own toggles say. It alone also adds the camera button and game camera move marks.
        var center = toggles.OnlyCenterKeyFollows;
        if (center || toggles.StayOnStairs)
        {
            // Each mark flag is set before its hooks are tried, so a later Use never hooks the
            // same methods twice, even when the first try failed.
            if (!_areStairsMarked)
            {
                _areStairsMarked = true;
                MarkStairs(harmony);
            }
        }

        if (center || toggles.StayAfterMenuClose)
        {
            if (!_isMenuCloseMarked)
            {
                _isMenuCloseMarked = true;
                MarkMenuClose(harmony);
            }
        }

        if (center || toggles.StayAfterBuildMode)
        {
            if (!_isBuildExitMarked)
            {
                _isBuildExitMarked = true;
                MarkBuildExit(harmony);
            }
        }

        // The camera button marks and the game move marks are hooked together, only once, and only
        // for the center-key mode.
        if (!center || _areCenterKeyMovesMarked)
        {
            return;
        }

        _areCenterKeyMovesMarked = true;
        MarkCameraToggle(harmony);
        MarkGameCameraMoves(harmony);
    }

    /// <summary>
    /// Marks the moments that the game uses for snapping a view.
    /// </summary>
    private static void MarkStairs(Harmony harmony)
    {
        // The Enter method is passed as the prefix and the Leave method in the third hook slot, so
        // Stairs is the marked source while AE_FloorMove.Run runs. Every mark below uses the same
        // shape.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(AE_FloorMove), nameof(AE_FloorMove.Run),
            nameof(EnterStairs), null, nameof(LeaveStairs),
            "the camera stays put when your character takes stairs or a ladder",
            "the camera still snaps to your character on stairs and ladders");
        // Arriving on the new floor is a separate game action, so it is marked under its own
        // source, StairsArrival, rather than Stairs.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(AE_FloorTeleport), nameof(AE_FloorTeleport.Run),
            nameof(EnterArrival), null, nameof(LeaveArrival),
            "the camera stays put when your character comes out on another floor",
            "the camera still jumps to your character's new floor after stairs and ladders");
    }

    /// <summary>
    /// Marks the moments that the game uses for snapping a view for when closing a menu.
    /// </summary>
    private static void MarkMenuClose(Harmony harmony)
    {
        // Wrapping TryReturnToPlayerFloor means a SetCameraMode call made while it runs reaches
        // KeepViewIfSnap with MenuClose as its source.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(Reducer_Web_SelectMenu),
            nameof(Reducer_Web_SelectMenu.TryReturnToPlayerFloor), nameof(EnterMenuClose), null,
            nameof(LeaveMenuClose),
            "the camera stays on the floor you were viewing when an object menu closes",
            "the camera still snaps to your character's floor when an object menu closes");
    }

    /// <summary>
    /// Marks the moments that the game uses for snapping a view for when closing the build menu.
    /// </summary>
    private static void MarkBuildExit(Harmony harmony)
    {
        // Wrapping OnExitInstallPlanMode means the SetCameraMode calls it makes are seen as
        // BuildExit.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(CameraManager),
            nameof(CameraManager.OnExitInstallPlanMode), nameof(EnterBuildExit), null, nameof(LeaveBuildExit),
            "the camera stays where it was when build mode ends",
            "the camera still snaps to your character when build mode ends");
    }

    /// <summary>
    /// Marks the two paths the camera mode button takes, and the one they both send through.
    /// </summary>
    /// <remarks>
    /// The button's own action is told apart from a camera key the game also understands, so
    /// only the button keeps following the player.
    /// </remarks>
    private static void MarkCameraToggle(Harmony harmony)
    {
        // Both screen layouts share EnterCameraToggle and LeaveCameraToggle, so either layout's
        // toggle marks the same CameraToggle source.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(Reducer_Web_CoreUI0),
            nameof(Reducer_Web_CoreUI0.Trigger_RA_CameraMode), nameof(EnterCameraToggle), null,
            nameof(LeaveCameraToggle),
            "the game's camera mode toggle is watched",
            "the game's rotate keys may still send the camera back to your character from another floor");
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(Reducer_Web_CoreUI1),
            nameof(Reducer_Web_CoreUI1.Trigger_RA_CameraMode), nameof(EnterCameraToggle), null,
            nameof(LeaveCameraToggle),
            "the game's camera mode toggle is watched on the second screen layout",
            "the game's rotate keys may still send the camera back to your character from another floor");
        // When the OnCameraModeChanged hook fails, the button hooks below are not added. Presses
        // are then never timestamped, and _buttonPressedAt keeps its 'never' value for
        // PlayerAsker.
        if (!PatchKit.Patch(harmony, typeof(SnapPatches), typeof(LogicAdapter),
                nameof(LogicAdapter.OnCameraModeChanged), nameof(EnterGameCameraKey), null,
                nameof(LeaveGameCameraKey),
                "the game's camera keys are told apart from the camera button",
                "the camera button on the screen does not bring the camera back to your character while you look around (the center key still does)"))
        {
            return;
        }

        // Both layouts feed the same NoteCameraButton prefix. It returns nothing, so it only
        // records a time and never stops SendAction from running.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(Ac_CoreUI0_CameraMode),
            nameof(Ac_CoreUI0_CameraMode.SendAction), nameof(NoteCameraButton), null, null,
            "the camera button on the screen brings the camera back to your character",
            "the camera button on the screen does not bring the camera back to your character while you look around (the center key still does)");
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(Ac_CoreUI1_CameraMode),
            nameof(Ac_CoreUI1_CameraMode.SendAction), nameof(NoteCameraButton), null, null,
            "the camera button on the second screen layout brings the camera back to your character",
            "the camera button on the screen does not bring the camera back to your character while you look around (the center key still does)");
    }

    /// <summary>
    /// Marks the game's own camera moves that must still reach your character: cutscenes, photo mode,
    /// a world start, the tutorial's door scene and map travel.
    /// </summary>
    private static void MarkGameCameraMoves(Harmony harmony)
    {
        // These are moves the game makes on its own. Wrapping them means KeepViewIfSnap passes a
        // named source to SnapRules instead of an unmarked one.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(CameraManager),
            nameof(CameraManager.SetFollowTargetForCutscene), nameof(EnterCutscene), null, nameof(LeaveCutscene),
            "cutscenes still move the camera",
            "a cutscene may not show its scene while you look around on your character's floor");
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(CameraManager), nameof(CameraManager.EnterPhotoMode),
            nameof(EnterPhotoMode), null, nameof(LeavePhotoMode),
            "photo mode still starts on your character",
            "photo mode may not start on your character while you look around on their floor");
        // Exiting photo mode shares the PhotoMode source with entering it, through the same Enter
        // and Leave pair.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(CameraManager), nameof(CameraManager.ExitPhotoMode),
            nameof(EnterPhotoMode), null, nameof(LeavePhotoMode),
            "leaving photo mode still returns to your character",
            "leaving photo mode may not return to your character while you look around on their floor");
        // StartBattle is marked as WorldStart, so the camera move at the start of a world carries
        // that source.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(CameraManager), nameof(CameraManager.StartBattle),
            nameof(EnterWorldStart), null, nameof(LeaveWorldStart),
            "a world still starts with the camera on your character",
            "a world may not start with the camera on your character");
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(Guide_PlayDoorAnimation),
            nameof(Guide_PlayDoorAnimation.Update), nameof(EnterTutorialDoor), null, nameof(LeaveTutorialDoor),
            "the tutorial's door scene still moves the camera",
            "the tutorial's door scene may not move the camera while you look around");
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(AE_MoveMap), nameof(AE_MoveMap.Run),
            nameof(EnterMapTravel), null, nameof(LeaveMapTravel),
            "travelling to another map still moves the camera",
            "travelling to another map may not move the camera there");
        // Returning from a map shares the MapTravel source with AE_MoveMap, so both directions of
        // map travel are judged alike.
        PatchKit.Patch(harmony, typeof(SnapPatches), typeof(AE_Exit2Start), nameof(AE_Exit2Start.Run),
            nameof(EnterMapTravel), null, nameof(LeaveMapTravel),
            "returning from a map still moves the camera",
            "returning from a map may not move the camera back");
    }

    /// <summary>
    /// Marks the way up the stairs or down the ladder, with <see cref="AE_FloorMove"/>.
    /// </summary>
    private static void EnterStairs() => Enter(SnapSource.Stairs);

    /// <summary>
    /// Each Leave names the same source as the Enter above it, so Scope is told to close the very
    /// mark that Enter opened.
    /// </summary>
    private static void LeaveStairs() => Leave(SnapSource.Stairs);

    private static void EnterArrival() => Enter(SnapSource.StairsArrival);

    private static void LeaveArrival() => Leave(SnapSource.StairsArrival);

    private static void EnterMenuClose() => Enter(SnapSource.MenuClose);

    private static void LeaveMenuClose() => Leave(SnapSource.MenuClose);

    private static void EnterBuildExit() => Enter(SnapSource.BuildExit);

    private static void LeaveBuildExit() => Leave(SnapSource.BuildExit);

    /// <summary>
    /// Marks the path that swaps camera mode.
    /// </summary>
    private static void EnterCameraToggle() => Enter(SnapSource.CameraToggle);

    private static void LeaveCameraToggle() => Leave(SnapSource.CameraToggle);

    /// <summary>
    /// Marks the path the game runs when its camera mode changes.
    /// </summary>
    private static void EnterGameCameraKey() => Enter(SnapSource.GameCameraKey);

    private static void LeaveGameCameraKey() => Leave(SnapSource.GameCameraKey);

    private static void EnterCutscene() => Enter(SnapSource.Cutscene);

    private static void LeaveCutscene() => Leave(SnapSource.Cutscene);

    private static void EnterPhotoMode() => Enter(SnapSource.PhotoMode);

    private static void LeavePhotoMode() => Leave(SnapSource.PhotoMode);

    private static void EnterWorldStart() => Enter(SnapSource.WorldStart);

    private static void LeaveWorldStart() => Leave(SnapSource.WorldStart);

    private static void EnterTutorialDoor() => Enter(SnapSource.TutorialDoor);

    private static void LeaveTutorialDoor() => Leave(SnapSource.TutorialDoor);

    private static void EnterMapTravel() => Enter(SnapSource.MapTravel);

    private static void LeaveMapTravel() => Leave(SnapSource.MapTravel);

    /// <summary>
    /// Wraps <see cref="SnapScope.Enter"/> so an error is logged instead of ending a frame.
    /// </summary>
    private static void Enter(SnapSource source)
    {
        // Enter stamps the mark with the current frame count. KeepViewIfSnap and NoteCameraButton
        // query Scope.Active with the frame count of their own call.
        try
        {
            Scope.Enter(source, Time.frameCount);
        }
        catch (Exception e)
        {
            // The source goes into the message, so a failing mark can be told apart from the
            // others in the log.
            PatchKit.Fail($"marking a camera snap ({source})", e);
        }
    }

    /// <summary>
    /// Wraps <see cref="SnapScope.Leave"/> so an error is logged instead of ending a frame.
    /// </summary>
    private static void Leave(SnapSource source)
    {
        try
        {
            Scope.Leave(source);
        }
        catch (Exception e)
        {
            PatchKit.Fail($"ending a camera snap ({source})", e);
        }
    }

    /// <summary>
    /// Remembers when the camera button is pressed, while the camera is free.
    /// </summary>
    private static void NoteCameraButton()
    {
        try
        {
            // A null camera counts as not free.
            var camera = WorldCamera.Existing();
            var isFree = camera is not null && camera._cameraMode_k__BackingField == CameraMode.FreeView;
            // The active source and whether the camera is free go to SnapRules, which alone
            // decides whether this press counts as an ask to follow.
            if (SnapRules.IsCameraButtonFollowAsk(Scope.Active(Time.frameCount), isFree))
            {
                // Unscaled time is used because PlayerAsker also compares against
                // Time.unscaledTime. The ask window is therefore not stretched or stopped by the
                // game's time scale.
                _buttonPressedAt = Time.unscaledTime;
            }
        }
        catch (Exception e)
        {
            PatchKit.Fail("noting the camera button", e);
        }
    }

    /// <summary>
    /// Stops a camera change from snapping the view back to the player, when it is allowed.
    /// </summary>
    private static bool KeepViewIfSnap(CameraManager __instance, CameraMode __0, int __1, bool __2)
    {
        try
        {
            // This is a Harmony prefix on SetCameraMode: returning true lets the game's method
            // run, and returning false skips it.
            var source = Scope.Active(Time.frameCount);
            // Outside center-key mode, an unmarked call is left to the game untouched. In
            // center-key mode every call, marked or not, goes to the rules.
            if (source == SnapSource.None && !_toggles.OnlyCenterKeyFollows)
            {
                return true; // the game's path
            }

            // __0 is the mode being asked for. __1 is checked against the camera's map config id,
            // and __2 is passed on to the request unchanged.
            var asksForPlayer = __0 == CameraMode.LockPlayer;
            // The prefix runs ahead of SetCameraMode, so this reads the mode in force before the
            // change.
            var onFloorView = __instance._cameraMode_k__BackingField == CameraMode.FreeView;
            // The asker is only looked up for requests to follow the player made while in free
            // view in center-key mode; in every other case it stays null.
            var asker = _toggles.OnlyCenterKeyFollows && asksForPlayer && onFloorView
                ? PlayerAsker(__instance)
                : null;

            // The request's fifth value is true when __1 equals the current map config id. Its
            // sixth value is true when a player ask was found.
            var verdict = SnapRules.Judge(new SnapRequest(source, asksForPlayer, __2, onFloorView,
                __1 == __instance._mapConfigId_k__BackingField, asker is not null), _toggles);
            // Every verdict is handed to Report, which writes to the file log only for the kinds
            // it has a line for.
            Report(verdict, source, asker, __1);

            return verdict != SnapVerdict.Kept; // the game's path unless the view is kept
        }
        catch (Exception e)
        {
            PatchKit.Fail("checking a camera snap", e);
            // A failure hands the call back to the game, so an error leaves the game's own camera
            // change in place.
            return true; // the game's path
        }
    }

    /// <summary>
    /// Says which request this came from, when it is one the player asked for.
    /// </summary>
    private static string PlayerAsker(CameraManager camera)
    {
        // The center key counts if it is asking right now or was pressed within the ask window. It
        // is checked before the camera button, so when both qualify the log names the center key.
        var now = Time.unscaledTime;
        if (CameraKeys.IsCenterFollowAsk(camera) ||
            SnapRules.IsWithinAskWindow(CameraKeys.CenterPressedAt, now))
        {
            return "you pressed the center key";
        }

        // A null result means no player ask was found, and SnapRequest receives it as false.
        return SnapRules.IsWithinAskWindow(_buttonPressedAt, now) ? "you pressed the camera button" : null;
    }

    /// <summary>
    /// Remembers, into the file log, the changes that were held and the asks that got through.
    /// </summary>
    private static void Report(SnapVerdict verdict, SnapSource source, string asker, int floor)
    {
        // Unmarked calls only reach Report in center-key mode, because in other modes
        // KeepViewIfSnap returns before judging them.
        var how = source == SnapSource.None ? "unmarked" : source.ToString();
        var line = verdict switch
        {
            SnapVerdict.Kept => $"kept the view instead of snapping to your character ({how})",
            SnapVerdict.PlayerAsked => $"followed your character: {asker} ({how})",
            SnapVerdict.GameNeedsCamera => $"followed your character: the game needs the camera ({how})",
            SnapVerdict.AnotherFloor => $"followed your character: the game asked for another floor or map ({how}, floor {floor})",
            _ => null,
        };
        // Verdicts without a line in the switch above write nothing.
        if (line is not null)
        {
            _logFileOnly(line);
        }
    }
}
