/*
 * Tracks a per-frame stack of the sources moving the camera. Enter pushes a source, Leave pops it
 * only when it is on top, and Active reports the top for the frame asked about. The first Enter on
 * a new frame throws away whatever was left open, so an unmatched Enter never carries into the
 * next frame.
 */
namespace Camera.Core;

/// <summary>
/// Which of the things that can move the camera are at work in the current frame, so a jump can be
/// told apart by where it came from.
/// </summary>
public sealed class SnapScope
{
  readonly System.Collections.Generic.List<SnapSource> _open = new();
  int _frame = int.MinValue;

  /// <summary>Records that <paramref name="source"/> is at work in this frame, starting afresh on a new frame.</summary>
  public void Enter(SnapSource source, int frame)
  {
    if (frame != _frame)
    {
      _open.Clear();
      _frame = frame;
    }

    _open.Add(source);
  }

  /// <summary>Marks that one thing is finished, dropping it if it was the latest one entered.</summary>
  public void Leave(SnapSource source)
  {
    if (_open.Count > 0 && _open[^1] == source)
      _open.RemoveAt(_open.Count - 1);
  }

  /// <summary>What is currently at work in <paramref name="frame"/>, or <see cref="SnapSource.None"/> when nothing is.</summary>
  public SnapSource Active(int frame) => frame == _frame && _open.Count > 0
    ? _open[^1]
    : SnapSource.None;
}
