/*
 * Turns one key text from the config into a KeyChoice, as the plugin does for each key setting.
 */
using System;

namespace Camera.Core
{
    // How a key setting in the config file is read. Empty or None turns the key off; Game, where the
    // setting allows it, means the game's own binding; anything else is kept as a key name.
    public readonly record struct KeyChoice(KeyChoiceKind Kind, string Name)
    {
        public static KeyChoice Off => new(KeyChoiceKind.None, "");
        public static KeyChoice Game => new(KeyChoiceKind.Game, "");

        public static KeyChoice Parse(string? text, bool canUseGameKey)
        {
            // A null text is treated like an empty one, and surrounding spaces are trimmed before
            // any match.
            string raw = (text ?? "").Trim();
            if (raw.Length == 0 || raw.Equals("None", StringComparison.OrdinalIgnoreCase))
            {
                return Off;
            }
            // Where canUseGameKey is false, Game falls through and is kept as a key named Game.
            if (canUseGameKey && raw.Equals("Game", StringComparison.OrdinalIgnoreCase))
            {
                return Game;
            }
            return new(KeyChoiceKind.Named, raw);
        }
    }
}
