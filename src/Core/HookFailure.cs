/*
 * Matching is ordinal and case-sensitive at the start only, so Could not hook does not count.
 */
namespace Camera.Core
{
    // Tells apart a message reporting a hook that could not be landed.
    public static class HookFailure
    {
        public const string Prefix = "could not hook";

        public static bool Is(string message) => message.StartsWith(Prefix, System.StringComparison.Ordinal);
    }
}
