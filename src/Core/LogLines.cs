/*
 * Queues timestamped lines from any thread and drains them into one text block when asked. Add and
 * Take can run at the same time, and a line added during a Take lands in that batch or the next.
 */
using System;
using System.Collections.Concurrent;
using System.Text;

namespace Camera.Core;

/// <summary>
/// Lines waiting to be written to the log, queued so the code that records them never has to
/// wait for the writing.
/// </summary>
public sealed class LogLines
{
  /// <summary>When each line happened - carried so the stamp is the moment and not when it was written.</summary>
  readonly ConcurrentQueue<(DateTime At, string Text)> _waiting = new();

  /// <summary>
  /// Stamps are written in local time with milliseconds, after ToLocalTime converts the moment
  /// given to Add.
  /// </summary>
  const string StampFormat = "yyyy-MM-dd HH:mm:ss.fff";

  /// <summary>Records one line with the moment it happened.</summary>
  public void Add(DateTime atUtc, string message) => _waiting.Enqueue((atUtc, message));

  /// <summary>
  /// Every line recorded since the last call, in the order they happened, each stamped and ended,
  /// `null` when there are none.
  /// </summary>
  public string? Take()
  {
    if (_waiting.IsEmpty)
      return null;

    var into = new StringBuilder();
    while (_waiting.TryDequeue(out var line))
      into.Append(line.At.ToLocalTime().ToString(StampFormat)).Append(' ')
        .Append(line.Text).Append(Environment.NewLine);
    // Another reader can empty the queue between the IsEmpty check and the loop, so nothing gets
    // appended; that case also returns null.
    return into.Length == 0 ? null : into.ToString();
  }
}
