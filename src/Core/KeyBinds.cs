/*
 * Wraps a read delegate from action to key code with an optional per-action cache. While IsWatched
 * is set, KeyFor answers from the dictionary and calls the delegate only on a miss. Forget bumps a
 * version number that the next KeyFor compares against before clearing the cache.
 */
namespace Camera.Core
{
    // Reads the key bound to an action. While watched, each answer is remembered until Forget is
    // called; otherwise every read asks again.
    public sealed class KeyBinds
    {
        readonly System.Func<int, int> _read;

        // Raised by Forget; the next read sees the change and clears what it remembers.
        volatile int _version;
        /// <summary>
        /// The version the cache was filled under; a mismatch with _version empties it.
        /// </summary>
        int _knownVersion;
        readonly System.Collections.Generic.Dictionary<int, int> _known = new();

        public KeyBinds(System.Func<int, int> read)
        {
            _read = read;
        }

        // Whether answers are remembered between reads.
        public bool IsWatched { get; set; }

        public int KeyFor(int action)
        {
            if (!IsWatched)
            {
                return _read(action);
            }

            if (_knownVersion != _version)
            {
                _known.Clear();
                _knownVersion = _version;
            }

            if (_known.TryGetValue(action, out int keyCode))
            {
                return keyCode;
            }

            keyCode = _read(action);
            _known[action] = keyCode;
            return keyCode;
        }

        // The next read asks again for every action.
        public void Forget() => _version++;
    }
}
