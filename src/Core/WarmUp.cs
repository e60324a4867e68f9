/*
 * Run calls each check in turn and folds their results into one summary line, where -1 in a count
 * stands for a failed check; each check builds its own objects and hands nothing to the next.
 */
using System;

namespace Camera.Core;

// runs every path once up front, so its first real use does not pay for the JIT
public static class WarmUp
{
    // the game's action number for rotating left, and the key codes the key check uses
    const int RotateLeftAction = 1;
    const int PeriodKey = 46;
    const int SpaceKey = 32;
    const int PageUpKey = 280;

    public static string Run()
    {
        var seen = TurnTheView();
        var runs = JudgeEverySnap();
        var withKeys = CheckKeys();
        var reads = ReadKeysTwice();
        var gated = CheckGate();
        var log = new LogLines();
        log.Add(DateTime.UtcNow, "warm-up");
        var readable = log.Take() is not null;
        // the view numbers are cast to int, so they are cut toward zero, not rounded
        return $"view {(int)seen.Yaw} {(int)seen.Pitch} {(int)seen.Height}, kept {runs} snaps, {withKeys} keys usable, {reads} key reads, gate {(gated ? "right" : "wrong")}, log {(readable ? "taken" : "empty")}";
    }

    // steers a view with keys, mouse and scroll, then runs a second one through each kind of suspension
    static View TurnTheView()
    {
        // yaw 0 means no yaw limit; the zoom ends 0.5 and 3 give log ends of about -0.69 and 1.10,
        // so CanZoom is true
        var limits = ViewLimits.From(0f, 25f, 85f, -4f, 20f, 0.5f, 3f);
        var view = new ViewDriver(limits, 0f);
        var keys = new HeldKeys(RotateLeft: false, RotateRight: true, TiltUp: false, TiltDown: false, Raise: false, Lower: false);
        // only RotateRight is held, so IsAny is true and the key input is used instead of ViewPush.None
        var input = keys.IsAny ? ViewInput.FromKeys(keys, new KeySpeeds(90f, 45f, 6f), 1f) : ViewPush.None;
        input += ViewInput.FromMouse(0f, 0f, 0.25f, false, false);
        input += ViewInput.FromScroll(0f, 1f);
        var seen = view.Step(input, false, Suspensions.Of(new CameraFlags(false, false, false, false), true), 45f, 0.1f);
        var turning = new ViewDriver(limits, 12f);
        turning.Step(input, false, Suspension.None, 45f, 0.016f);
        // these steps differ in the flag set and the second argument given to Suspensions.Of, and
        // the last passes true as the second Step argument instead
        turning.Step(ViewPush.None, false, Suspensions.Of(new CameraFlags(false, false, false, true), false), 45f, 0.016f);
        turning.Step(ViewPush.None, false, Suspensions.Of(new CameraFlags(true, false, false, false), true), 45f, 0.016f);
        turning.Step(ViewPush.None, true, Suspension.None, 45f, 0.016f);
        turning.Use(limits, 0f);
        turning.Forget();
        return seen;
    }

    // enters and leaves the snap scope once, then asks the judge about every snap source with the toggle off and on
    static int JudgeEverySnap()
    {
        var scope = new SnapScope();
        var runs = 0;
        scope.Enter(SnapSource.Stairs, 1);
        // read before Leave, so it keeps the answer from inside the scope, later handed to
        // IsCameraButtonFollowAsk
        var inside = scope.Active(1);
        scope.Leave(SnapSource.Stairs);
        foreach (var source in Enum.GetValues<SnapSource>())
        {
            // pass 1 switches the fourth toggle on, so each source is judged twice and runs can
            // reach twice the number of sources
            for (var pass = 0; pass < 2; pass++)
            {
                if (SnapRules.Judge(new SnapRequest(source, true, false, true, false, false), new SnapToggles(true, true, true, pass == 1)) == SnapVerdict.Kept)
                {
                    runs++;
                }
            }
        }
        // any helper answering false turns the result into -1, so a zero count of kept snaps stays
        // distinct from a failed check
        if (!SnapRules.IsWithinAskWindow(0f, 0.1f) || !SnapRules.IsCameraButtonFollowAsk(inside, true)
            || !SnapRules.IsCenterKeyFollowAsk(true, true, true) || !FollowZoom.ShouldCarry(true, true)
            || !HookFailure.Is("could not hook warm-up"))
        {
            return -1;
        }
        return runs;
    }

    // parses the key settings and checks the wanted keys against the ones already taken
    static int CheckKeys()
    {
        // read from settings-style lines; the pause key name found here goes into the taken key's
        // label below
        var names = TimeControlKeys.Read(new[] { "[Keys]", "PauseToggleKey = Space", "CenterCameraKey = G" });
        var parsed = KeyChoice.Parse("Game", true).Kind == KeyChoiceKind.Game
            && KeyChoice.Parse("PageUp", false).Kind == KeyChoiceKind.Named
            && DragButtons.Parse("Middle").GetValueOrDefault() == DragButton.Middle;
        var wanted = new WantedKey[]
        {
            new WantedKey("RotateLeftKey", PeriodKey, RotateLeftAction),
            new WantedKey("RaiseKey", PageUpKey, null),
            new WantedKey("TiltUpKey", SpaceKey, null),
        };
        var taken = new TakenKey[]
        {
            new TakenKey(PeriodKey, "the game's CameraRotateLeft key", RotateLeftAction),
            new TakenKey(SpaceKey, "Time Control's " + names.PauseToggleKey + " key", null),
        };
        var usable = 0;
        // each usable verdict adds one; the period and space keys are both wanted and taken, while
        // PageUp is wanted but taken by nothing
        foreach (var verdict in KeyClash.Check(wanted, taken))
        {
            if (verdict.IsUsable)
            {
                usable++;
            }
        }
        // the clash check has already run, but a failed parse still replaces its count with -1
        if (!parsed)
        {
            return -1;
        }
        return usable;
    }

    // asks for a key twice, then again after the bindings were forgotten; the count says how many reads went through
    static int ReadKeysTwice()
    {
        var reads = 0;
        var bindings = new KeyBinds(action =>
        {
            reads++;
            // reads counts only the times KeyBinds calls this delegate, which hands back the
            // action number plus one
            return action + 1;
        }) { IsWatched = true };
        bindings.KeyFor(1);
        bindings.KeyFor(1);
        bindings.Forget();
        bindings.KeyFor(1);
        return reads;
    }

    // the gate that limits key handling to one per frame
    static bool CheckGate()
    {
        var gate = new HotKeyGate();
        gate.NoteBlocked(10);
        // right after a block the gate waits for a frame and stays shut in the next one
        var wants = gate.NeedsFrame && !gate.IsFree(11);
        var free = gate.IsFree(12);
        gate.NoteFree();
        // true only if the gate wanted a frame, refused 11, freed 12 and stopped wanting a frame
        // after NoteFree
        return wants && free && !gate.NeedsFrame;
    }
}
