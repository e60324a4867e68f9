/*
 * Sends each message to the BepInEx log and queues it with a UTC timestamp for a background thread
 * that appends it to the mod's own file. Producers only add to LogLines and signal the event; the
 * thread trims the file once at start, then waits and writes one batch per wake. The _gate lock
 * keeps trimming, batches and the exit flush from touching the file together. File errors are
 * swallowed, so logging never throws into the caller.
 */
using System;
using System.IO;
using System.Threading;
using Camera.Core;

namespace Camera.Adapters;

/// <summary>Writes to the BepInEx log and the mod's own file.</summary>
internal sealed class CameraLog
{
    /// <summary>Above this size the file is trimmed when the log starts.</summary>
    private const long TrimAboveBytes = 1024 * 1024;

    /// <summary>How much of the file's end is kept when it is trimmed.</summary>
    private const int KeepBytes = 200 * 1024;

    /// <summary>How long to wait for the gate on exit.</summary>
    private const int QuitWaitMilliseconds = 2_000;

    /// <summary>The BepInEx log.</summary>
    private readonly BepInEx.Logging.ManualLogSource _bepinex;
    /// <summary>Where the mod's own file is.</summary>
    private readonly string _path;
    /// <summary>
    /// Held by the writer thread during trims and batches, and by the exit handler.
    /// </summary>
    private readonly object _gate = new object();
    private readonly LogLines _lines = new LogLines();
    /// <summary>
    /// Sets made while the thread is busy leave at most one pending wake.
    /// </summary>
    private readonly AutoResetEvent _wake = new AutoResetEvent(false);

    public CameraLog(BepInEx.Logging.ManualLogSource bepinex, string path)
    {
        _bepinex = bepinex;
        _path = path;
        try
        {
            // A background thread does not keep the process alive, so ProcessExit writes what it
            // leaves behind; if the thread cannot start, lines queue and are never written.
            new Thread(WriteLoop) { IsBackground = true, Name = "Camera log" }.Start();
            AppDomain.CurrentDomain.ProcessExit += WriteOnQuit;
        }
        catch (Exception)
        {
            // Without the thread only the BepInEx log is written.
        }
    }

    /// <summary>Writes to BepInEx and to the file.</summary>
    public void Write(string message)
    {
        // Hook failures go out as errors; the file always gets the line.
        if (Camera.Core.HookFailure.Is(message))
        {
            _bepinex.LogError(message);
        }
        else
        {
            _bepinex.LogInfo(message);
        }
        WriteFileOnly(message);
    }

    /// <summary>
    /// Writes to the mod's own file only.
    /// </summary>
    public void WriteFileOnly(string message)
    {
        try
        {
            _lines.Add(DateTime.UtcNow, message);
            _wake.Set();
        }
        catch (Exception) { }
    }

    /// <summary>On a single thread, in the order of its lines.</summary>
    private void WriteLoop()
    {
        try
        {
            // Runs once, before any line of this run is appended.
            TrimIfLarge();
            while (true)
            {
                _wake.WaitOne();
                WriteWaiting();
            }
        }
        catch (Exception) { }
    }

    /// <summary>
    /// Writes what is still waiting on exit, unless the gate is not free within the wait.
    /// </summary>
    private void WriteOnQuit(object sender, EventArgs e)
    {
        // Waits at most 2 seconds; if the writer still holds the gate, queued lines are not
        // written.
        if (!Monitor.TryEnter(_gate, QuitWaitMilliseconds))
        {
            return;
        }
        try
        {
            WriteWaitingLocked();
        }
        finally
        {
            Monitor.Exit(_gate);
        }
    }

    /// <summary>One batch, while owning the gate.</summary>
    private void WriteWaiting()
    {
        lock (_gate)
        {
            WriteWaitingLocked();
        }
    }

    /// <summary>One batch. The caller owns the gate.</summary>
    private void WriteWaitingLocked()
    {
        try
        {
            string? text = _lines.Take();
            if (text != null)
            {
                File.AppendAllText(_path, text);
            }
        }
        catch (Exception) { }
    }

    /// <summary>
    /// Cuts the file down to its last lines when it has grown too large.
    /// </summary>
    private void TrimIfLarge()
    {
        lock (_gate)
        {
            try
            {
                var info = new FileInfo(_path);
                if (!info.Exists || info.Length <= TrimAboveBytes)
                {
                    return;
                }
                byte[] rest = File.ReadAllBytes(_path);
                // Example: a 1,572,864-byte file gives from = 1,572,864 − 204,800 = 1,368,064,
                // moved just past the next newline so the kept part starts on a whole line; with
                // no newline after it, IndexOf gives -1, line is 0 and the cut stays at from.
                int from = rest.Length - KeepBytes;
                int line = Array.IndexOf(rest, (byte)'\n', from) + 1;
                File.WriteAllBytes(_path, rest[(line > 0 ? line : from)..]);
            }
            catch (Exception)
            {
                // The file is left as it is.
            }
        }
    }
}
