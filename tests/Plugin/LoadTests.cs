/*
 * Each test but the last two starts the example host in its own temporary folder through Game,
 * which writes any chosen settings into the config file before the start and feeds the commands on
 * standard input; the test then reads the config file, the BepInEx log and the camera log. One
 * test builds the camera log adapter directly, and the last calls Core.WarmUp.Run.
 */
namespace Camera.Tests;

/// <summary>P1 to P4: what the plug-in does as it loads.</summary>
public class LoadTests
{
    [Fact]
    public void Load_BindsEverySettingWithDefaultAndDescription_AndLogsTheStart()
    {
        var game = new Game();
        game.Run("");

        string config = File.ReadAllText(game.ConfigFile);
        // A run with no settings written lets the plug-in write the whole file, so the count of
        // default-value lines is the count of bound settings.
        Assert.Equal(30, config.Split('\n').Count(line => line.StartsWith("# Default value:")));
        Assert.Contains("## How many degrees the camera turns for each pixel you drag", config);
        Assert.Contains("MouseSensitivity = 0.25", config);
        Assert.Contains("RotateLeftKey = Game", config);
        Assert.Contains("===== Camera 0.4.3 started: rotate on (mouse Middle)", game.BepInExLog);
        Assert.Contains("===== Camera 0.4.3 started: rotate on (mouse Middle)", game.CameraLog);
        Assert.Contains("Exiled's Toolkit is not installed, so settings are read once at start.", game.BepInExLog);
    }

    [Fact]
    public void Load_FallsBackToMiddleForAnUnknownButton_AndClampsNumbers_KeepingTheFileAsWritten()
    {
        // Each Set adds a section and key line; Run joins them into the config file before the
        // start.
        var game = new Game().Set("Rotate", "MouseButton", "Left").Set("Zoom", "ScrollSpeed", "10")
            .Set("Smoothing", "Rate", "NaN").Set("Zoom", "Closest", "0.5");
        game.Run("", withToolkit: true);

        Assert.Contains("Rotate.MouseButton 'Left' is not Middle, Right or None, using Middle", game.CameraLog);
        Assert.Contains("(mouse Middle)", game.CameraLog);
        // ScrollSpeed 10 is used as 5 and Rate NaN as 12.
        Assert.Contains("smoothing 12, scroll speed x5", game.CameraLog);
        // Clamping changes only the value used, not what the user wrote.
        Assert.Contains("ScrollSpeed = 10", File.ReadAllText(game.ConfigFile));
        Assert.DoesNotContain("Exiled's Toolkit is not installed", game.BepInExLog);
    }

    [Fact]
    public void UsersEditOfTheConfigFile_IsReadAtTheNextStart()
    {
        var game = new Game();
        game.Run("");
        // The second Run reuses the same folder and, with no Set calls, leaves this edited file in
        // place.
        File.WriteAllText(game.ConfigFile, File.ReadAllText(game.ConfigFile).Replace("StayOnStairs = true", "StayOnStairs = false"));
        game.Run("");

        Assert.Contains("stay on stairs off", game.CameraLog);
    }

    [Fact]
    public void CameraLog_TrimsALargeFileAtStartToWholeLines_StampsLines_AndWritesTheLastOnesAtExit()
    {
        var game = new Game();
        Directory.CreateDirectory(game.BepInEx);
        // Each line is 34 bytes, so 40,000 lines make about 1.36 MB, well above the 200 KB kept.
        string old = string.Concat(Enumerable.Range(0, 40_000).Select(i => $"old line {i:D6} of an earlier run\n"));
        File.WriteAllText(Path.Combine(game.BepInEx, "camera.log"), old);

        game.Run("hold F2 0.1; stairs 2");

        string log = game.CameraLog;
        // This run's first line carries a timestamp; everything before it is what trimming kept.
        var start = System.Text.RegularExpressions.Regex.Match(log, @"\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3} ===== Camera");
        string kept = log[..start.Index];
        Assert.True(kept.Length <= 200 * 1024, $"kept {kept.Length} bytes");
        // A kept part that starts with a whole old line shows the cut fell on a line boundary.
        Assert.StartsWith("old line ", kept);
        Assert.EndsWith("old line 039999 of an earlier run\n", kept);
        // Written on the frame before the example quits: the exit writes it.
        Assert.EndsWith("kept the view instead of snapping to your character (StairsArrival)" + Environment.NewLine, log);
    }

    [Fact]
    public void HookFailures_GoToTheBepInExLogAsErrors_AndOtherLinesAsInfo()
    {
        string folder = Directory.CreateTempSubdirectory("camera").FullName;
        // Points BepInEx at the temporary folder before the adapter is built, so its LogOutput.log
        // is written there.
        BepInEx.Paths.BepInExRootPath = folder;
        var log = new Adapters.CameraLog(new BepInEx.Logging.ManualLogSource("Camera"), Path.Combine(folder, "camera.log"));

        log.Write("could not hook CameraManager.Update, the camera cannot be turned");
        log.Write("camera keys: none");
        log.WriteFileOnly("kept the view");

        string bepinex = File.ReadAllText(Path.Combine(folder, "LogOutput.log"));
        Assert.Contains("[Error  :    Camera] could not hook CameraManager.Update", bepinex);
        Assert.Contains("[Info   :    Camera] camera keys: none", bepinex);
        Assert.DoesNotContain("kept the view", bepinex);
    }

    [Fact]
    public void LiveSettings_WithTheToolkit_RerunApplyOnAChange()
    {
        var game = new Game();
        game.Run("set Snap.StayOnStairs false; set Zoom.ScrollSpeed 2", withToolkit: true);

        var summaries = game.CameraLog.Split('\n').Where(line => line.Contains("only the center key follows")).ToList();
        // One summary comes from the start and one from each of the two set commands.
        Assert.Equal(3, summaries.Count);
        Assert.Contains("stay on stairs off", summaries[1]);
        Assert.Contains("scroll speed x2", summaries[2]);
    }

    [Fact]
    public void LiveSettings_WithoutTheToolkit_AreReadOnce()
    {
        var game = new Game();
        game.Run("set Snap.StayOnStairs false");

        // Without the toolkit no summary follows the set, though the set still reaches the file.
        Assert.Single(game.CameraLog.Split('\n'), line => line.Contains("only the center key follows"));
        Assert.Contains("StayOnStairs = false", File.ReadAllText(game.ConfigFile));
    }

    [Fact]
    public void WarmUp_RunsEveryPath()
    {
        // The whole summary string is compared, so any changed path shows up here.
        Assert.Equal("view 90 0 0, kept 10 snaps, 2 keys usable, 2 key reads, gate right, log taken", Core.WarmUp.Run());
    }
}
