/*
 * Stand-in for Exiled's Toolkit, an optional plug-in that can't be had here: live settings, which
 * rerun an apply whenever a watched entry changes, and whether a text box has focus.
 */
using System;
using BepInEx.Configuration;

namespace ExiledToolkit
{
    public static class LiveSettings
    {
        public static void Watch(Action apply, params ConfigEntryBase[] entries)
        {
            apply();
            foreach (ConfigEntryBase entry in entries)
                entry.SettingChanged += (_, _) => apply();
        }
    }

    public static class Typing
    {
        public static bool IsActive { get; set; }
    }
}
