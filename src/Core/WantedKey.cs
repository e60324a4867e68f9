/*
 * Plain records passed to and from the key clash check: the keys wanted, the keys something
 * already holds, and the verdict for each wanted key.
 */
namespace Camera.Core;

/// <summary>
/// One key the user asked us to bind, with the action of our own it is bound on, if any.
/// </summary>
public readonly record struct WantedKey(string Setting, int Key, int? OwnAction = null);

/// <summary>
/// A key that is already in use, what uses it, and the action it fires, if known.
/// </summary>
public readonly record struct TakenKey(int Key, string By, int? Action = null);

/// <summary>What came of one key: usable, or shared with something that is going to keep it.</summary>
public readonly record struct KeyVerdict(string Setting, int Key, string? ClashesWith)
{
  /// <summary>
  /// A zero key counts as unbound, so it is never usable, even with no clash.
  /// </summary>
  public bool IsUsable => Key != 0 && ClashesWith is null;
}
