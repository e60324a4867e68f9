/*
 * Pins down the rules in Core with exact values: snap verdicts, key clashes, view limits, orbit
 * aiming, input scaling, smoothing, config parsing and small per-frame memos. Each test builds
 * plain values, calls a static rule or a small object in a fixed order, and compares the results,
 * so these numbers are what a change in Core must keep. The tests share only the two read-only
 * toggle sets.
 */
using Camera.Core;

namespace Camera.Tests;

/// <summary>The rules in Core that the jobs rest on.</summary>
public class CoreTests
{
    /// <summary>
    /// The third toggle governs build-exit jumps, since turning it off lets BuildExit through
    /// below; the fourth makes only the center key follow.
    /// </summary>
    private static readonly SnapToggles AllOn = new(true, true, true, false);
    private static readonly SnapToggles CenterOnly = new(false, false, false, true);

    /// <summary>
    /// The defaults describe a following, free camera with no force, no ask and no viewed-floor
    /// match, so each assert names only what it varies.
    /// </summary>
    private static SnapVerdict Judge(SnapSource source, SnapToggles toggles, bool isForced = false, bool isViewedFloor = false,
        bool isPlayerAsking = false, bool isFollow = true, bool isCameraFree = true) =>
        SnapRules.Judge(new SnapRequest(source, isFollow, isForced, isCameraFree, isViewedFloor, isPlayerAsking), toggles);

    [Fact]
    public void SnapRules_WithTheToggles_HoldTheirOwnSources()
    {
        // Not following, or a camera that isn't free, is no jump at all. A forced stairs move
        // passes but a forced stairs arrival is still kept, and a menu close passes only onto the
        // viewed floor.
        Assert.Equal(SnapVerdict.NotAJump, Judge(SnapSource.Stairs, AllOn, isFollow: false));
        Assert.Equal(SnapVerdict.NotAJump, Judge(SnapSource.Stairs, AllOn, isCameraFree: false));
        Assert.Equal(SnapVerdict.Kept, Judge(SnapSource.Stairs, AllOn));
        Assert.Equal(SnapVerdict.Allowed, Judge(SnapSource.Stairs, AllOn, isForced: true));
        Assert.Equal(SnapVerdict.Kept, Judge(SnapSource.StairsArrival, AllOn, isForced: true));
        Assert.Equal(SnapVerdict.Kept, Judge(SnapSource.MenuClose, AllOn));
        Assert.Equal(SnapVerdict.Allowed, Judge(SnapSource.MenuClose, AllOn, isViewedFloor: true));
        Assert.Equal(SnapVerdict.Allowed, Judge(SnapSource.BuildExit, AllOn, isForced: true));
        Assert.Equal(SnapVerdict.Allowed, Judge(SnapSource.BuildExit, new SnapToggles(true, true, false)));
        Assert.Equal(SnapVerdict.Allowed, Judge(SnapSource.None, AllOn));
        Assert.False(new SnapToggles(false, false, false).IsAnyOn);
    }

    [Fact]
    public void SnapRules_WithOnlyCenterKeyFollows_LetThroughThePlayerAndTheGamesMoves()
    {
        // A player's ask wins even over a cutscene; without one the game's own moves follow, while
        // the other jumps keep the view even when forced.
        Assert.Equal(SnapVerdict.PlayerAsked, Judge(SnapSource.Cutscene, CenterOnly, isPlayerAsking: true));
        foreach (var source in new[] { SnapSource.Cutscene, SnapSource.PhotoMode, SnapSource.WorldStart, SnapSource.TutorialDoor, SnapSource.MapTravel })
            Assert.Equal(SnapVerdict.GameNeedsCamera, Judge(source, CenterOnly));
        foreach (var source in new[] { SnapSource.Stairs, SnapSource.MenuClose, SnapSource.CameraToggle, SnapSource.GameCameraKey })
            Assert.True(SnapRules.ShouldKeepView(new SnapRequest(source, true, true, true, false), CenterOnly));
        // With no source, a jump to another floor is reported as such, and one on the viewed floor
        // is kept.
        Assert.Equal(SnapVerdict.AnotherFloor, Judge(SnapSource.None, CenterOnly));
        Assert.Equal(SnapVerdict.Kept, Judge(SnapSource.None, CenterOnly, isViewedFloor: true));
    }

    [Fact]
    public void SnapRules_Asks_CountOnlyInTheirWindowAndState()
    {
        // The window is the half second after the ask, both ends included, so 10.5 is in and 10.51
        // out; a time before the ask, or an ask at negative infinity, never matches.
        Assert.True(SnapRules.IsWithinAskWindow(10f, 10.5f));
        Assert.False(SnapRules.IsWithinAskWindow(10f, 10.51f));
        Assert.False(SnapRules.IsWithinAskWindow(10f, 9.9f));
        Assert.False(SnapRules.IsWithinAskWindow(float.NegativeInfinity, 1f));
        Assert.True(SnapRules.IsCameraButtonFollowAsk(SnapSource.None, true));
        Assert.False(SnapRules.IsCameraButtonFollowAsk(SnapSource.GameCameraKey, true));
        Assert.False(SnapRules.IsCameraButtonFollowAsk(SnapSource.None, false));
        Assert.False(SnapRules.IsCenterKeyFollowAsk(true, false, true));
    }

    [Fact]
    public void SnapScope_ReportsTheLatestOpenSource_OfItsFrameOnly()
    {
        // Leaving Stairs out of order keeps StairsArrival as the latest; once that leaves too,
        // Stairs shows again. Entries from frame 1 don't count on frame 2.
        var scope = new SnapScope();
        scope.Enter(SnapSource.Stairs, 1);
        scope.Enter(SnapSource.StairsArrival, 1);
        Assert.Equal(SnapSource.StairsArrival, scope.Active(1));
        scope.Leave(SnapSource.Stairs);
        Assert.Equal(SnapSource.StairsArrival, scope.Active(1));
        scope.Leave(SnapSource.StairsArrival);
        Assert.Equal(SnapSource.Stairs, scope.Active(1));
        Assert.Equal(SnapSource.None, scope.Active(2));
        scope.Enter(SnapSource.MenuClose, 2);
        scope.Leave(SnapSource.MenuClose);
        Assert.Equal(SnapSource.None, scope.Active(2));
    }

    [Fact]
    public void KeyClash_KeepsTheFirstAsker_AndLetsAnActionKeepItsOwnKey()
    {
        // A and B want 5, held by 'other'; C wants 7, held by rotate for its own action 1, so it
        // keeps it; D's action 2 doesn't match pause; E's code 0 clashes with nothing yet isn't
        // usable. With nothing taken, B clashes with A, the first asker.
        var verdicts = KeyClash.Check(
            new[] { new WantedKey("A", 5), new WantedKey("B", 5), new WantedKey("C", 7, 1), new WantedKey("D", 8, 2), new WantedKey("E", 0) },
            new[] { new TakenKey(7, "rotate", 1), new TakenKey(8, "pause"), new TakenKey(5, "other") });

        Assert.Equal(new string?[] { "other", "other", null, "pause", null }, verdicts.Select(verdict => verdict.ClashesWith));
        Assert.Equal(new[] { false, false, true, false, false }, verdicts.Select(verdict => verdict.IsUsable));
        var kept = KeyClash.Check(new[] { new WantedKey("A", 5), new WantedKey("B", 5) }, Array.Empty<TakenKey>());
        Assert.Equal("A", kept[1].ClashesWith);
    }

    [Fact]
    public void ViewLimits_From_SortsClampsAndFallsBack()
    {
        // A NaN yaw means no limit; pitch 3..90 clamps to 5..89, height −80..500 to −50..100, and
        // zoom 0.1..20 to 0.2..10, kept as logarithms. Yaw 200 also counts as no limit, and equal
        // zoom ends turn zoom off.
        var limits = ViewLimits.From(float.NaN, 90f, 3f, -80f, 500f, 0.1f, 20f);

        Assert.False(limits.IsYawLimited);
        Assert.Equal((5f, 89f, -50f, 100f), (limits.PitchMin, limits.PitchMax, limits.HeightMin, limits.HeightMax));
        Assert.Equal(MathF.Log(0.2f), limits.ZoomOutMin, 0.0001f);
        Assert.Equal(MathF.Log(10f), limits.ZoomOutMax, 0.0001f);
        Assert.False(ViewLimits.From(200f, 25f, 85f, 1f, -1f).IsYawLimited);
        Assert.Equal(30f, ViewLimits.From(30f, 25f, 85f, 0f, 0f).YawLimit);
        Assert.False(ViewLimits.From(0f, 25f, 85f, 0f, 0f, 1f, 1f).CanZoom);
    }

    [Fact]
    public void Orbit_AimClampsEachPart_AndPitchIsMeasuredFromTheBase()
    {
        var limits = ViewLimits.From(30f, 10f, 60f, -1f, 2f, 0.5f, 2f);

        // Each part clamps on its own: yaw 50 to 30, pitch 100 to 30 because 10..60 is measured
        // from base pitch 30, giving −20..30, height 5 to 2, and zoom-out 9 to log 2.
        var aimed = Orbit.Aim(View.Default, new ViewPush(50f, 100f, 5f, 9f), limits, 30f);
        Assert.Equal(new View(30f, 30f, 2f, MathF.Log(2f)), aimed);
        Assert.Equal((-20f, 30f), Orbit.PitchRange(limits, 30f));
        // Pitch 40..60 from base 30 would be 10..30, but the range is stretched down to 0. A NaN
        // base gives no range, and non-finite pushes leave Default as it is.
        Assert.Equal((0f, 30f), Orbit.PitchRange(ViewLimits.From(0f, 40f, 60f, 0f, 0f), 30f));
        Assert.Equal((0f, 0f), Orbit.PitchRange(limits, float.NaN));
        Assert.Equal(View.Default, Orbit.Aim(View.Default, new ViewPush(float.NaN, 0f, float.PositiveInfinity), limits, 30f));
    }

    [Fact]
    public void Orbit_Rewrap_ShiftsBothViewsByOneTurn()
    {
        // When the target leaves (−180, 180], both views move by one turn, keeping their gap: 175
        // and 190 become −185 and −170, −180 becomes 180, and 100 stays.
        var (current, target) = Orbit.Rewrap(new View(175f, 1f, 2f), new View(190f, 1f, 2f));
        Assert.Equal((-185f, -170f), (current.Yaw, target.Yaw));
        Assert.Equal(180f, Orbit.Rewrap(View.Default, new View(-180f, 0f, 0f)).Target.Yaw);
        Assert.Equal(100f, Orbit.Rewrap(View.Default, new View(100f, 0f, 0f)).Target.Yaw);
    }

    [Fact]
    public void ViewInput_ScalesKeysByTimeAndMouseBySensitivity_AndCapsNotches()
    {
        // The two turn keys cancel; tilt gives 45 × 0.5 = 22.5 and lower gives −6 × 0.5 = −3.
        // Mouse 10, 4 at 0.5 gives −5, 2; eight notches cap at five, up means in, and NaN gives
        // nothing.
        var keys = ViewInput.FromKeys(new HeldKeys(true, true, true, false, false, true), new KeySpeeds(90f, 45f, 6f), 0.5f);
        Assert.Equal(new ViewPush(0f, 22.5f, -3f), keys);
        Assert.Equal(new ViewPush(-5f, 2f, 0f), ViewInput.FromMouse(10f, 4f, 0.5f, true, true));
        Assert.Equal(-5f * ViewInput.ZoomOutPerNotch * 2f, ViewInput.FromScroll(8f, 2f).ZoomOut, 0.0001f);
        Assert.Equal(ViewPush.None, ViewInput.FromScroll(float.NaN, 1f));
    }

    [Fact]
    public void ViewDriver_StepsBySuspension_AndSmoothingEasesTheSameHoweverTimeIsSplit()
    {
        // Rate 10 over 0.1 s blends 1 − e^(−1) of the way. Hard returns Default but keeps the
        // target; Soft holds yaw 0 and drops the push; rate 0 lands at once; and the step's flag
        // returns Default.
        var driver = new ViewDriver(ViewLimits.From(0f, 25f, 85f, -4f, 20f), 10f);
        driver.Step(new ViewPush(10f, 0f, 0f), false, Suspension.None, 45f, 0.1f);
        Assert.Equal(10f * (1f - MathF.Exp(-1f)), driver.Current.Yaw, 0.001f);
        Assert.Equal(View.Default, driver.Step(ViewPush.None, false, Suspension.Hard, 45f, 0.1f));
        Assert.Equal(10f, driver.Target.Yaw);
        var eased = driver.Step(new ViewPush(10f, 0f, 0f), false, Suspension.Soft, 45f, 0.1f);
        Assert.Equal(0f, eased.Yaw);
        Assert.Equal(10f, driver.Target.Yaw);
        driver.Use(ViewLimits.From(0f, 25f, 85f, -4f, 20f), 0f);
        Assert.Equal(10f, driver.Step(ViewPush.None, false, Suspension.None, 45f, 0.1f).Yaw);
        Assert.Equal(View.Default, driver.Step(new ViewPush(5f, 0f, 0f), true, Suspension.None, 45f, 0.1f));

        // Easing compounds exponentially, so one 0.1 s step equals two of 0.05 s; a view a hair
        // from its target snaps onto it, and negative time blends nothing.
        var once = Smoothing.Toward(View.Default, new View(10f, 0f, 0f), 10f, 0.1f);
        var twice = Smoothing.Toward(Smoothing.Toward(View.Default, new View(10f, 0f, 0f), 10f, 0.05f), new View(10f, 0f, 0f), 10f, 0.05f);
        Assert.Equal(once.Yaw, twice.Yaw, 0.0001f);
        Assert.Equal(new View(10f, 0f, 0f), Smoothing.Toward(new View(9.995f, 0f, 0f), new View(10f, 0f, 0f), 1f, 0.001f));
        Assert.Equal(0f, Smoothing.Blend(10f, -1f));
        // The fourth flag gives Soft unless the second argument is true; the third gives Hard even
        // with it true.
        Assert.Equal(Suspension.Soft, Suspensions.Of(new CameraFlags(false, false, false, true), false));
        Assert.Equal(Suspension.None, Suspensions.Of(new CameraFlags(false, false, false, true), true));
        Assert.Equal(Suspension.Hard, Suspensions.Of(new CameraFlags(false, false, true, false), true));
    }

    [Fact]
    public void KeyChoiceAndDragButtons_ReadTheConfigText()
    {
        // Text is trimmed, and 'none' or null is off; 'game' means the game's key only when the
        // second argument allows it, and otherwise 'Game' stays a named key. Empty means no drag
        // button, and Left is refused with null.
        Assert.Equal(KeyChoice.Off, KeyChoice.Parse(" none ", true));
        Assert.Equal(KeyChoice.Off, KeyChoice.Parse(null, true));
        Assert.Equal(KeyChoice.Game, KeyChoice.Parse("game", true));
        Assert.Equal(new KeyChoice(KeyChoiceKind.Named, "Game"), KeyChoice.Parse("Game", false));
        Assert.Equal(DragButton.Right, DragButtons.Parse(" right "));
        Assert.Equal(DragButton.None, DragButtons.Parse(""));
        Assert.Null(DragButtons.Parse("Left"));
    }

    [Fact]
    public void TimeControlKeys_ReadOnlyTheKeysSection()
    {
        // Only the [Keys] section counts, its name and key names read in any case; lines starting
        // with # and lines without = are skipped, and a later value wins, so pause ends as L.
        Assert.Equal(TimeControlKeyNames.Defaults, TimeControlKeys.Read(new[] { "[Other]", "PauseToggleKey = K" }));
        var names = TimeControlKeys.Read(new[] { "[keys]", "# CenterCameraKey = X", "PauseToggleKey = K", "junk", "centercamerakey=H", "PauseToggleKey = L" });
        Assert.Equal(new TimeControlKeyNames("L", "H"), names);
    }

    [Fact]
    public void KeyBinds_RemembersWhileWatched_UntilForgotten()
    {
        // Each read returns reads × 10 + action: 21 shows an unwatched lookup reads again, 31
        // twice shows a watched one keeps its value, and 41 follows Forget.
        var reads = 0;
        var binds = new KeyBinds(action => ++reads * 10 + action);
        binds.KeyFor(1);
        Assert.Equal(21, binds.KeyFor(1));
        binds.IsWatched = true;
        Assert.Equal(31, binds.KeyFor(1));
        Assert.Equal(31, binds.KeyFor(1));
        binds.Forget();
        Assert.Equal(41, binds.KeyFor(1));
    }

    [Fact]
    public void HotKeyGate_SkipsTheFrameAfterABlock()
    {
        // A block on frame 10 also closes frame 11, and frame 12 is free; NoteFree lifts the block
        // at once.
        var gate = new HotKeyGate();
        Assert.False(gate.NeedsFrame);
        gate.NoteBlocked(10);
        Assert.False(gate.IsFree(10));
        Assert.False(gate.IsFree(11));
        Assert.True(gate.IsFree(12));
        gate.NoteFree();
        Assert.True(gate.IsFree(10));
    }

    [Fact]
    public void LogLines_StampsInOrder_AndTakesEachOnce()
    {
        // Lines get the local time to the millisecond and a newline, in order; Take empties the
        // buffer and returns null when nothing waits.
        var lines = new LogLines();
        Assert.Null(lines.Take());
        var at = new DateTime(2026, 1, 2, 3, 4, 5, 678, DateTimeKind.Utc);
        lines.Add(at, "first");
        lines.Add(at, "second");
        string stamp = at.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss.fff");
        Assert.Equal($"{stamp} first{Environment.NewLine}{stamp} second{Environment.NewLine}", lines.Take());
        Assert.Null(lines.Take());
    }

    [Fact]
    public void ViewMemo_KeepsTheLastTwoViews()
    {
        // Only two entries are held: after the third Keep, view 1 is gone and view 2 gives the
        // newest value, 3.
        var memo = new ViewMemo<int>();
        memo.Keep(new View(1f, 0f, 0f), 1);
        memo.Keep(new View(2f, 0f, 0f), 2);
        memo.Keep(new View(2f, 0f, 0f), 3);
        Assert.True(memo.TryGet(new View(2f, 0f, 0f), out int newest));
        Assert.Equal(3, newest);
        Assert.False(memo.TryGet(new View(1f, 0f, 0f), out _));
        memo.Forget();
        Assert.False(memo.TryGet(new View(2f, 0f, 0f), out _));
    }
}
