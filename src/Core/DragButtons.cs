/*
 * Matching is trimmed and case-insensitive, so right with spaces around it gives Right; the plugin
 * turns a null result into Middle with a logged warning.
 */
namespace Camera.Core
{
    // What the config text for the camera's drag button reads as: Middle, Right, or None (also for
    // an empty value). Anything else is left to the caller, which falls back loudly.
    public static class DragButtons
    {
        // null for a name that is none of them, so the caller can fall back loudly about it.
        public static DragButton? Parse(string? text)
        {
            // A null text counts as empty, so it gives None rather than null.
            string value = (text ?? "").Trim();
            if (value.Length == 0 || value.Equals("None", System.StringComparison.OrdinalIgnoreCase))
            {
                return DragButton.None;
            }
            if (IsMiddle(value))
            {
                return DragButton.Middle;
            }
            if (IsRight(value))
            {
                return DragButton.Right;
            }
            // Reached for any other text, such as Left, which the plugin logs and replaces with
            // Middle.
            return null;
        }

        static bool IsMiddle(string value)
            => value.Equals("Middle", System.StringComparison.OrdinalIgnoreCase);

        static bool IsRight(string value)
            => value.Equals("Right", System.StringComparison.OrdinalIgnoreCase);
    }
}
