using System.Diagnostics;
using System.Globalization;
using System.Text.RegularExpressions;

namespace Camera.Tests;

/// <summary>
/// The game with the plug-in, started through the host's example in a folder of its own: settings
/// written before the start, then the commands a user's input makes.
/// </summary>
internal sealed class Game
{
    public string Folder { get; } = Directory.CreateTempSubdirectory("camera").FullName;
    private readonly List<string> _settings = new();

    public string BepInEx => Path.Combine(Folder, "BepInEx");
    public string ConfigFile => Path.Combine(BepInEx, "config", "com.dev.survivallog.camera.cfg");
    public string CameraLog => File.ReadAllText(Path.Combine(BepInEx, "camera.log"));
    public string BepInExLog => File.ReadAllText(Path.Combine(BepInEx, "LogOutput.log"));

    /// <summary>What the example printed: the log lines, then each command and the camera's state after it.</summary>
    public string Output { get; private set; } = "";

    public Game Set(string section, string key, string value)
    {
        _settings.Add($"[{section}]\n{key} = {value}");
        return this;
    }

    /// <summary>Starts the game, gives it the commands and waits until it has quit; returns the last state.</summary>
    public State Run(string commands, bool withToolkit = false)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile)!);
        if (_settings.Count > 0) File.WriteAllText(ConfigFile, string.Join("\n", _settings));
        var start = new ProcessStartInfo("dotnet") { RedirectStandardInput = true, RedirectStandardOutput = true };
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "Example.dll"));
        start.ArgumentList.Add(Folder);
        if (withToolkit) start.ArgumentList.Add("--toolkit");
        using var example = Process.Start(start)!;
        example.StandardInput.Write(commands.Replace("; ", "\n") + "\n");
        example.StandardInput.Close();
        Output = example.StandardOutput.ReadToEnd();
        example.WaitForExit();
        Assert.Equal(0, example.ExitCode);
        return States.LastOrDefault();
    }

    public IEnumerable<State> States => Output.Split('\n').Where(line => line.StartsWith("  ")).Select(State.Parse);

    /// <summary>The camera as the example prints it.</summary>
    public sealed record State(string Mode, int ViewedFloor, int CharacterFloor, float Yaw, float Pitch,
        float OffsetX, float OffsetY, float OffsetZ, float Fov, float FreeX, float FreeY, float FreeZ,
        float FreeYaw, float FreePitch, float FreeFov)
    {
        private static readonly Regex Line = new(
            @"(\w+) on (-?\d+), character on (-?\d+) \| follow: yaw (\S+) pitch (\S+) offset \((\S+), (\S+), (\S+)\) fov (\S+) \| free: position \((\S+), (\S+), (\S+)\) yaw (\S+) pitch (\S+) fov (\S+)");

        public static State Parse(string line)
        {
            var part = Line.Match(line).Groups;
            float Number(int group) => float.Parse(part[group].Value, CultureInfo.InvariantCulture);
            return new State(part[1].Value, (int)Number(2), (int)Number(3), Number(4), Number(5), Number(6), Number(7),
                Number(8), Number(9), Number(10), Number(11), Number(12), Number(13), Number(14), Number(15));
        }

        /// <summary>The follow camera's distance from the character.</summary>
        public float Distance => MathF.Sqrt(OffsetX * OffsetX + OffsetY * OffsetY + OffsetZ * OffsetZ);
    }
}
