/*
 * Drives the whole plug-in through a scripted game: each test sets config values, runs a
 * semicolon-separated script of key holds, drags, wheel notches and game events, then checks the
 * recorded states and the camera log. States holds one entry per script command, so the indices
 * below count commands from zero, and Run returns the last state. The game's own view is yaw 0,
 * pitch 45 and follow offset (0, 10, −10).
 */
namespace Camera.Tests;

/// <summary>P5 to P14: the plug-in's work frame by frame, from the input a user gives the game.</summary>
public class FrameTests
{
    /// <summary>The game's own view: its angle, and its follow offset.</summary>
    private static void AssertGameView(Game.State state)
    {
        Assert.Equal(0f, state.Yaw);
        Assert.Equal(45f, state.Pitch);
        Assert.Equal((0f, 10f, -10f), (state.OffsetX, state.OffsetY, state.OffsetZ));
    }

    /// <summary>
    /// Rate 0 makes the view land on its target at once, so held keys give exact values.
    /// </summary>
    private static Game AtOnce() => new Game().Set("Smoothing", "Rate", "0");

    [Fact]
    public void CameraKeys_TurnTiltRaiseAndReset_AtTheirSpeeds()
    {
        var game = AtOnce();
        // Raise moves 6 a second (10 to 13 in 0.5 s), tilt 45° a second (45 to 67.5), turn 90° a
        // second (45° in 0.5 s, back 22.5° in 0.25 s), and lowering for 0.25 s gives −1.5; Home
        // restores the game's view.
        game.Run("hold PageUp 0.5; hold Insert 0.5; hold Comma 0.5; hold Period 0.25; hold PageDown 0.25; press Home");

        var states = game.States.ToList();
        Assert.Equal(13f, states[0].OffsetY);
        Assert.Equal(67.5f, states[1].Pitch);
        Assert.Equal(45f, states[2].Yaw);
        Assert.Equal(22.5f, states[3].Yaw, 0.1f);
        Assert.Equal(-1.5f, states[4].OffsetY - states[3].OffsetY, 0.01f);
        AssertGameView(states[5]);
        Assert.Contains("camera keys: RotateLeftKey Period (the game's RotateCameraLeft key), RotateRightKey Comma (the game's RotateCameraRight key), TiltUpKey Insert, TiltDownKey Delete, RaiseKey PageUp, LowerKey PageDown, ResetKey Home", game.CameraLog);
    }

    [Fact]
    public void CameraKeys_ThatClash_AreDroppedWithALogLine()
    {
        // Each key collides with something: F1 with the game's Floor1 key, K with the pause key
        // read from Time Control's config file, Mouse2 with the middle-button drag, and W with the
        // pan keys. 'Bogus' falls back to Comma, and holding the dropped F1 and K leaves height
        // and pitch alone.
        var game = AtOnce().Set("Keys", "RaiseKey", "F1").Set("Keys", "TiltUpKey", "K").Set("Keys", "LowerKey", "Mouse2")
            .Set("Keys", "ResetKey", "W").Set("Keys", "RotateRightKey", "Bogus");
        Directory.CreateDirectory(Path.Combine(game.BepInEx, "config"));
        File.WriteAllText(Path.Combine(game.BepInEx, "config", "com.dev.survivallog.timecontrol.cfg"), "[Keys]\nPauseToggleKey = K\n");
        var state = game.Run("hold F1 0.5; hold K 0.5");

        string log = game.CameraLog;
        Assert.Contains("RaiseKey F1 is already used by the game's Floor1 key, so it is off", log);
        Assert.Contains("TiltUpKey K is already used by Time Control's pause key, so it is off", log);
        Assert.Contains("LowerKey Mouse2 is already used by the Rotate.MouseButton drag, so it is off", log);
        Assert.Contains("ResetKey W is already used by the game's camera pan keys, so it is off", log);
        Assert.Contains("RotateRightKey 'Bogus' is not a Unity key name, using Comma (the game's RotateCameraRight key)", log);
        Assert.Contains("camera keys: RotateLeftKey Period (the game's RotateCameraLeft key), RotateRightKey Comma (the game's RotateCameraRight key), TiltDownKey Delete", log);
        Assert.Equal((10f, 45f), (state.OffsetY, state.Pitch));
    }

    [Fact]
    public void CameraKeys_Wait_WhileTheGameOrAMenuTakesTheKeys()
    {
        var game = AtOnce();
        // Each PageUp hold happens while input is off, or a text box, web menu, panel, typing or a
        // rebind of Floor1 has the keys, so height stays 10 at every hold; the last Insert hold
        // shows tilting works again.
        game.Run("input off; hold PageUp 0.5; input on; textbox on; hold PageUp 0.5; textbox off; "
            + "webmenu on; hold PageUp 0.5; webmenu off; panel on; hold PageUp 0.5; panel off; "
            + "typing on; hold PageUp 0.5; typing off; rebind Floor1; hold PageUp 0.5; wait 0.1; hold Insert 0.5", withToolkit: true);

        var states = game.States.ToList();
        foreach (int held in new[] { 1, 4, 7, 10, 13, 16 })
            Assert.Equal(10f, states[held].OffsetY);
        Assert.Equal(67.5f, states[^1].Pitch);
    }

    [Fact]
    public void MouseDrag_TurnsAndTilts_WithSensitivityAndInversion_AndOtherDragsStayWithTheGame()
    {
        // Sensitivity 0.5 turns a middle drag of 20, 10 into yaw 10 and, inverted, pitch 45 + 5. A
        // left drag stays with the game: yaw and pitch keep, and only the free camera's X moves by
        // −5.
        var game = AtOnce().Set("Rotate", "MouseSensitivity", "0.5").Set("Rotate", "InvertY", "true");
        game.Run("drag Middle 20 10; drag Left 100 0");

        var states = game.States.ToList();
        Assert.Equal((10f, 50f, 0f), (states[0].Yaw, states[0].Pitch, states[0].FreeX));
        Assert.Equal((10f, 50f, -5f), (states[1].Yaw, states[1].Pitch, states[1].FreeX));
    }

    [Fact]
    public void MouseDrag_UsesTheConfiguredButton_OrNone()
    {
        // With Right as the button, a 40 drag turns yaw by 10 and the middle drag then pans the
        // free camera instead; with None nothing turns and no drag hook is logged.
        var right = AtOnce().Set("Rotate", "MouseButton", "Right");
        right.Run("drag Right 40 0; drag Middle 40 0");
        var none = AtOnce().Set("Rotate", "MouseButton", "None");
        var untouched = none.Run("drag Middle 40 0");

        Assert.Equal(10f, right.States.First().Yaw);
        Assert.Equal((10f, -2f), (right.States.Last().Yaw, right.States.Last().FreeX));
        Assert.Equal((0f, -2f), (untouched.Yaw, untouched.FreeX));
        Assert.DoesNotContain("mouse drag hooked", none.CameraLog);
    }

    [Fact]
    public void ScrollZoom_MovesTheCameraInAndOut_BetweenClosestAndFarthest()
    {
        var game = AtOnce();
        // Distance starts at √200 from the offset. Two notches in divide it by 1.1², ten more stop
        // at the closest, 0.5×, and twenty-five out stop at the farthest, 3×; the lens stays at
        // 40° throughout.
        game.Run("wheel 2; wheel 5; wheel 5; wheel -5; wheel -5; wheel -5; wheel -5; wheel -5");

        var states = game.States.ToList();
        float distance = MathF.Sqrt(200f);
        Assert.Equal(distance / 1.21f, states[0].Distance, 0.01f);
        Assert.Equal(distance * 0.5f, states[2].Distance, 0.01f);
        Assert.Equal(distance * 3f, states[^1].Distance, 0.01f);
        Assert.All(states, state => Assert.Equal(40f, state.Fov));
    }

    [Fact]
    public void ScrollZoom_WithClosestAndFarthestAtOne_LeavesTheGamesLensZoom()
    {
        // With closest and farthest both 1, zoom is off, so the wheel goes to the game's lens,
        // narrowing it to 36°, and the view is untouched.
        var state = AtOnce().Set("Zoom", "Closest", "1").Set("Zoom", "Farthest", "1").Run("wheel 2");

        Assert.Equal(36f, state.Fov);
        AssertGameView(state);
    }

    [Fact]
    public void Limits_HoldYawPitchFromTheGamesPitchAndHeight()
    {
        // Each hold outlasts its limit: a 90° turn stops at 30, tilt up at 60, tilt down at 40,
        // raise at +2 over the game's height, and lowering from there stops at −1, a change of −3.
        var game = AtOnce().Set("Rotate", "YawLimit", "30").Set("Rotate", "PitchMin", "40").Set("Rotate", "PitchMax", "60")
            .Set("Height", "Min", "-1").Set("Height", "Max", "2");
        game.Run("hold Comma 1; hold Insert 1; hold Delete 1; hold PageUp 1; hold PageDown 1");

        var states = game.States.ToList();
        Assert.Equal(30f, states[0].Yaw, 0.01f);
        Assert.Equal(60f, states[1].Pitch, 0.01f);
        Assert.Equal(40f, states[2].Pitch, 0.01f);
        Assert.Equal(2f, states[3].OffsetY - states[2].OffsetY, 0.01f);
        Assert.Equal(-3f, states[4].OffsetY - states[3].OffsetY, 0.01f);
    }

    [Fact]
    public void Smoothing_EasesTheViewAtRate()
    {
        // With default smoothing, half a second of raising leaves the height between 11 and 12.9,
        // short of 13; a second later it has arrived.
        var game = new Game();
        game.Run("hold PageUp 0.5; wait 1");

        var states = game.States.ToList();
        Assert.InRange(states[0].OffsetY, 11f, 12.9f);
        Assert.Equal(13f, states[1].OffsetY, 0.01f);
    }

    [Fact]
    public void Suspensions_PutTheGamesViewBackAtOnce_AndTheViewReturnsAfter()
    {
        var game = new Game();
        // Photo mode, a sub-camera and the death zoom each show the game's view on the very
        // command that starts them, even with smoothing on, and a second after each ends the 90°
        // turn is back.
        game.Run("hold Comma 1; wait 1; photo on; photo off; wait 1; subcamera on; subcamera off; wait 1; deathzoom on; deathzoom off; wait 1");

        var states = game.States.ToList();
        foreach (int suspended in new[] { 2, 5, 8 })
        {
            AssertGameView(states[suspended]);
            Assert.Equal(90f, states[suspended + 2].Yaw, 0.1f);
        }
    }

    [Fact]
    public void BuildMode_EasesBackToTheGamesView_WhenNotAllowed_AndTheViewReturnsAfter()
    {
        // With build mode disallowed, entering it starts easing toward the game's view (yaw 60 to
        // 89.9), reaches it a second later, and returns to 90 after leaving; when allowed, the
        // turn stays.
        var game = new Game().Set("Rotate", "AllowInBuildMode", "false");
        game.Run("hold Comma 1; wait 1; build on; wait 1; build off; wait 1");
        var allowed = new Game().Run("hold Comma 1; wait 1; build on; wait 1");

        var states = game.States.ToList();
        Assert.InRange(states[2].Yaw, 60f, 89.9f);
        AssertGameView(states[3]);
        Assert.Equal(90f, states[5].Yaw, 0.1f);
        Assert.Equal(90f, allowed.Yaw, 0.1f);
    }

    [Fact]
    public void FreeView_OrbitsTheFreeCameraWithTheTurnedView_InsideTheWorldsBounds()
    {
        var game = AtOnce();
        // F2 opens the free view; a 90° turn orbits the free camera to (−10, 20, 0). Fifteen
        // notches out reach the 3× farthest, so Y rises to 10 + 30 while X stops at −20.
        game.Run("hold F2 0.1; hold Comma 1; wheel -5; wheel -5; wheel -5");

        var states = game.States.ToList();
        Assert.Equal((90f, 45f), (states[1].FreeYaw, states[1].FreePitch));
        Assert.Equal((-10f, 20f, 0f), (states[1].FreeX, states[1].FreeY, states[1].FreeZ));
        Assert.Equal(-20f, states[^1].FreeX, 0.01f);
        Assert.Equal(10f + 30f, states[^1].FreeY, 0.01f);
    }

    [Fact]
    public void NewWorld_RestoresTheGamesAngle_AndForgetsTheOldView()
    {
        var game = AtOnce();
        // A new world brings back the game's view, and the next raise starts from yaw 0 and pitch
        // 45, not from the old turn and tilt.
        game.Run("hold Comma 0.5; hold Insert 0.5; world; hold PageUp 0.5");

        var states = game.States.ToList();
        AssertGameView(states[2]);
        Assert.Equal((0f, 45f, 13f), (states[3].Yaw, states[3].Pitch, states[3].OffsetY));
    }

    [Fact]
    public void OnlyCenterKeyFollows_HoldsEveryJump_ButTheCenterKeyTheButtonAndTheGamesOwnMoves()
    {
        var game = AtOnce();
        // Counted from zero: stairs (1), menu (2) and build exit (4) keep the free view on floor
        // 2; the camera button (5), Space (8), a cutscene (11), photo mode (13), a door (16),
        // travel (18, landing on floor 7) and the return (20) each switch to following.
        game.Run("hold F2 0.1; stairs 3; menu; build on; build off; button; wait 1; "
            + "hold F2 0.1; press Space; wait 1; hold F2 0.1; cutscene; hold F2 0.1; photo on; photo off; "
            + "hold F2 0.1; door; hold F2 0.1; travel 7; hold F2 0.1; return");

        var states = game.States.ToList();
        foreach (int held in new[] { 1, 2, 4 })
            Assert.Equal(("FreeView", 2), (states[held].Mode, states[held].ViewedFloor));
        foreach (int followed in new[] { 5, 8, 11, 13, 16, 18, 20 })
            Assert.Equal("LockPlayer", states[followed].Mode);
        Assert.Equal(7, states[18].ViewedFloor);
        string log = game.CameraLog;
        foreach (string source in new[] { "Stairs", "StairsArrival", "MenuClose", "BuildExit" })
            Assert.Contains($"kept the view instead of snapping to your character ({source})", log);
        Assert.Contains("followed your character: you pressed the camera button (CameraToggle)", log);
        Assert.Contains("followed your character: you pressed the center key (CameraToggle)", log);
        foreach (string source in new[] { "WorldStart", "Cutscene", "PhotoMode", "TutorialDoor", "MapTravel" })
            Assert.Contains($"followed your character: the game needs the camera ({source})", log);
    }

    [Fact]
    public void SnapToggles_EachHoldItsOwnJump_WhenOnlyCenterKeyFollowsIsOff()
    {
        // Each game turns holds off: the first lets the menu close follow, the second lets stairs
        // and build exit follow, and with all three off the stairs jump follows and the log says
        // so.
        var stairs = AtOnce().Set("Snap", "OnlyCenterKeyFollows", "false").Set("Snap", "StayAfterMenuClose", "false");
        stairs.Run("hold F2 0.1; stairs 3; menu; hold F2 0.1; build on; build off");
        var menus = AtOnce().Set("Snap", "OnlyCenterKeyFollows", "false").Set("Snap", "StayOnStairs", "false")
            .Set("Snap", "StayAfterBuildMode", "false");
        menus.Run("hold F2 0.1; stairs 3; hold F2 0.1; menu; build on; build off");
        var none = AtOnce().Set("Snap", "OnlyCenterKeyFollows", "false").Set("Snap", "StayOnStairs", "false")
            .Set("Snap", "StayAfterMenuClose", "false").Set("Snap", "StayAfterBuildMode", "false");
        var followed = none.Run("hold F2 0.1; stairs 3");

        Assert.Equal(new[] { "FreeView", "FreeView", "LockPlayer", "FreeView", "FreeView", "FreeView" }, stairs.States.Select(state => state.Mode));
        Assert.Equal(new[] { "FreeView", "LockPlayer", "FreeView", "FreeView", "FreeView", "LockPlayer" }, menus.States.Select(state => state.Mode));
        Assert.Equal("LockPlayer", followed.Mode);
        Assert.Contains("all automatic camera snaps left as the game has them", none.CameraLog);
    }

    [Fact]
    public void FollowZoom_CarriesToTheFreeView_WhenTheGameResetsFollowing()
    {
        // With zoom off the wheel narrows the follow lens to 36° while the free camera keeps 40;
        // the menu's reset of following carries 36 over, and F2 opens the free view at it.
        var game = AtOnce().Set("Zoom", "Closest", "1").Set("Zoom", "Farthest", "1");
        game.Run("wheel 2; menu; hold F2 0.1");

        var states = game.States.ToList();
        Assert.Equal((36f, 40f), (states[0].Fov, states[0].FreeFov));
        Assert.Equal(36f, states[1].FreeFov);
        Assert.Equal(("FreeView", 36f), (states[2].Mode, states[2].FreeFov));
    }

    [Fact]
    public void CenterKeyResetsView_ResetsTheView()
    {
        // With CenterKeyResetsView on, Space after a turn and a raise brings back the game's view.
        var state = AtOnce().Set("Keys", "CenterKeyResetsView", "true").Run("hold Comma 0.5; hold PageUp 0.5; press Space");

        AssertGameView(state);
    }
}
