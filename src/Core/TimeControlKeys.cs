/*
 * Parses INI-style lines into the two key names. It starts from the defaults and overrides a name
 * only when a matching entry appears inside the [Keys] section. Comments and lines without '=' are
 * skipped.
 */
using System;
using System.Collections.Generic;

namespace Camera.Core;

/// 命名由玩家在配置里自己填；这里只做解析，给缺省就用缺省。
public readonly record struct TimeControlKeyNames(string PauseToggleKey, string CenterCameraKey) {
  public static TimeControlKeyNames Defaults => new("Space", "G");
}

public static class TimeControlKeys {
  const string KeysSection = "[Keys]";

  public static TimeControlKeyNames Read(IEnumerable<string> lines) {
    TimeControlKeyNames keys = TimeControlKeyNames.Defaults;
    bool isInKeys = false;

    foreach (string raw in lines) {
      string line = raw.Trim();

      if (line.StartsWith('[')) {
        // Every header line resets the state, so entries under any other section are ignored until
        // a case-insensitive [Keys] header appears again.
        isInKeys = line.Equals(KeysSection, StringComparison.OrdinalIgnoreCase);
        continue;
      }
      if (!isInKeys || line.StartsWith('#')) continue;

      int split = line.IndexOf('=');
      if (split < 0) continue;

      string key = line[..split].Trim();
      string value = line[(split + 1)..].Trim();

      // A repeated key overwrites the earlier value, so the last occurrence wins.
      if (key.Equals("PauseToggleKey", StringComparison.OrdinalIgnoreCase)) keys = keys with { PauseToggleKey = value };
      else if (key.Equals("CenterCameraKey", StringComparison.OrdinalIgnoreCase)) keys = keys with { CenterCameraKey = value };
    }

    return keys;
  }
}
