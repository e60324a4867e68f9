/*
 * Callers report each blocked frame and the moment keys come free, then ask IsFree with the
 * current frame number; NeedsFrame says whether that number matters.
 */
namespace Camera.Core
{
    // Tracks whether the hot keys are free to use. The frame just after one on which keys were
    // blocked is still treated as blocked.
    public sealed class HotKeyGate
    {
        /// <summary>
        /// After NoteBlocked(10) with no NoteFree, IsFree(11) is false since 11 - 10 = 1, and
        /// IsFree(12) is true.
        /// </summary>
        int _blockedFrame;
        bool _isFree = true;

        public bool NeedsFrame => !_isFree;

        // Record that nothing blocks the keys any more.
        public void NoteFree() => _isFree = true;

        // Record a frame on which the keys were blocked.
        public void NoteBlocked(int frame)
        {
            _isFree = false;
            _blockedFrame = frame;
        }

        // Whether the player is free to use the hot keys on this frame. The frame just after one on
        // which keys were blocked is skipped once.
        public bool IsFree(int frame) => _isFree || frame - _blockedFrame > 1;
    }
}
