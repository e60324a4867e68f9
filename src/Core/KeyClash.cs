/*
 * Walks the wanted keys in list order and gives each a verdict. A zero key is unbound. A key that
 * matches an earlier kept key or a taken key clashes. Any other key is kept, so later wanted keys
 * clash with it. A taken key does not count when it is held by the wanted key's own action.
 */
using System;
using System.Collections.Generic;

namespace Camera.Core;

/// <summary>
/// Keeps one key from being asked for by two things.
/// </summary>
public static class KeyClash
{
  /// <summary>
  /// Fixes the verdict for each wanted key in the order they are wanted: a key already taken, or
  /// kept by one earlier in the list, is left unbound.
  /// </summary>
  public static IReadOnlyList<KeyVerdict> Check(
    IReadOnlyList<WantedKey> wanted, IReadOnlyList<TakenKey> taken)
  {
    var verdicts = new List<KeyVerdict>(wanted.Count);
    var kept = new List<WantedKey>(wanted.Count);

    foreach (var want in wanted)
    {
      var clashesWith = want.Key == 0 ? null : ClashFor(want, kept, taken);
      verdicts.Add(new KeyVerdict(want.Setting, want.Key, clashesWith));
      // Only non-clashing keys block later ones. For example, three settings on key 5 with nothing
      // taken leave the first kept and the other two clashing with the first one's Setting.
      if (want.Key != 0 && clashesWith is null)
        kept.Add(want);
    }

    return verdicts;
  }

  static string? ClashFor(
    WantedKey want, List<WantedKey> kept, IReadOnlyList<TakenKey> taken)
  {
    // Earlier kept settings are checked before taken keys, so a key that clashes with both reports
    // the setting.
    foreach (var other in kept)
      if (other.Key == want.Key)
        return other.Setting;

    foreach (var holder in taken)
      if (holder.Key == want.Key && !OwnActionTakesIt(want, holder))
        return holder.By;

    return null;
  }

  /// <summary>
  /// A key taken by the very action our own setting is bound on is not a clash.
  /// </summary>
  static bool OwnActionTakesIt(WantedKey want, TakenKey holder) =>
    want.OwnAction is int action && holder.Action == action;
}
