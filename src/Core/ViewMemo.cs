/*
 * remembers a per-view value for at most two views, so switching back and forth between two views
 * finds the earlier value again.
 */

namespace Camera.Core;

// the last two values kept and the view each belongs to, and nothing more; a newer entry pushes out the older one
public sealed class ViewMemo<T> where T : struct
{
    View _newestView;
    T _newest;
    bool _hasNewest;
    View _olderView;
    T _older;
    bool _hasOlder;

    public bool TryGet(View view, out T value)
    {
        // the newest entry is checked first, so when both entries hold the same view the newer
        // value wins
        if (_hasNewest && _newestView == view) { value = _newest; return true; }
        if (_hasOlder && _olderView == view) { value = _older; return true; }
        value = default;
        return false;
    }

    // the value becomes the newest entry; the one behind it goes
    public void Keep(View view, T value)
    {
        (_olderView, _older, _hasOlder) = (_newestView, _newest, _hasNewest);
        (_newestView, _newest, _hasNewest) = (view, value, true);
    }

    // drops both entries
    public void Forget() => _hasNewest = _hasOlder = false;
}
