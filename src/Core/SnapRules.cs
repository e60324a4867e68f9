/*
 * Judges follow jumps in one of two modes. With OnlyCenterKeyFollows on, jumps the player asked
 * for, jumps from game sources and unmarked jumps to another floor or map are not kept, and every
 * other jump is kept. With it off, each source's own toggle decides, and
 * sources with no toggle are allowed. ShouldKeepView reduces any verdict to kept or not.
 */
namespace Camera.Core;

/// <summary>
/// The player's settings for keeping the current view when the camera would jump.
/// </summary>
public readonly record struct SnapToggles(
  bool StayOnStairs,
  bool StayAfterMenuClose,
  bool StayAfterBuildMode,
  bool OnlyCenterKeyFollows = false)
{
  /// <summary>Whether any setting asks to hold the view at all.</summary>
  public bool IsAnyOn => StayOnStairs || StayAfterMenuClose || StayAfterBuildMode || OnlyCenterKeyFollows;
}

/// <summary>
/// Decides whether a camera jump should keep the current view or be allowed, from where the jump
/// came from and the player's settings.
/// </summary>
public static class SnapRules
{
  /// <summary>How long after a button press a jump still counts as that press working, seconds.</summary>
  public const float AskWindowSeconds = 0.5f;

  /// <summary>
  /// Whether <paramref name="now"/> is no earlier than <paramref name="askedAt"/> and within
  /// <see cref="AskWindowSeconds"/> of it.
  /// </summary>
  public static bool IsWithinAskWindow(float askedAt, float now)
  {
    // Example: asked at 10.0, a now of 10.5 is inside the window, while 10.51 and 9.9 are not; a
    // negative gap means the ask came after now.
    var sinceAsked = now - askedAt;
    return sinceAsked >= 0f && sinceAsked <= AskWindowSeconds;
  }

  /// <summary>
  /// Whether a follow counts as asked for by the camera button: the camera is free and the jump
  /// did not come from <see cref="SnapSource.GameCameraKey"/>.
  /// </summary>
  public static bool IsCameraButtonFollowAsk(SnapSource active, bool isCameraFree) =>
    isCameraFree && active != SnapSource.GameCameraKey;

  /// <summary>Whether the center key counts as asking for a follow: it is down, the keys are free
  /// and the camera is free.</summary>
  public static bool IsCenterKeyFollowAsk(bool isKeyDown, bool areKeysFree, bool isCameraFree) =>
    isKeyDown & areKeysFree & isCameraFree;

  /// <summary>Whether the camera stays on its current view for this jump.</summary>
  public static bool ShouldKeepView(SnapRequest request, SnapToggles toggles) =>
    Judge(request, toggles) is SnapVerdict.Kept;

  /// <summary>Which answer <paramref name="request"/> gets.</summary>
  public static SnapVerdict Judge(SnapRequest request, SnapToggles toggles)
  {
    // Anything that is not a follow, or happens while the camera is not free, is NotAJump before
    // any toggle is read, so ShouldKeepView is false for it.
    if (!request.IsFollow || !request.IsCameraFree)
      return SnapVerdict.NotAJump;
    // This mode replaces the per-source toggles entirely. For example, a Stairs jump with
    // StayOnStairs off is still Kept unless IsPlayerAsking is set. The player asking is checked
    // before the source.
    if (toggles.OnlyCenterKeyFollows)
      return request.IsPlayerAsking
        ? SnapVerdict.PlayerAsked
        : request.Source switch
        {
          SnapSource.None => request.IsViewedFloor ? SnapVerdict.Kept : SnapVerdict.AnotherFloor,
          SnapSource.Cutscene or SnapSource.PhotoMode or SnapSource.WorldStart
            or SnapSource.TutorialDoor or SnapSource.MapTravel
            => SnapVerdict.GameNeedsCamera,
          _ => SnapVerdict.Kept,
        };

    // A source with no toggle, or whose toggle is off, is Allowed. A forced Stairs jump is
    // allowed, but a StairsArrival jump is still held.
    return IsHeldBackBySetting(request, toggles) ? SnapVerdict.Kept : SnapVerdict.Allowed;
  }

  /// <summary>Whether the player's setting for this jump's source holds the view.</summary>
  static bool IsHeldBackBySetting(SnapRequest request, SnapToggles toggles) => request.Source switch
  {
    SnapSource.Stairs => toggles.StayOnStairs && !request.IsForced,
    SnapSource.StairsArrival => toggles.StayOnStairs,
    SnapSource.MenuClose => toggles.StayAfterMenuClose && IsElsewhere(request),
    SnapSource.BuildExit => toggles.StayAfterBuildMode && IsElsewhere(request),
    _ => false,
  };

  /// <summary>A jump that is not forced and not to the floor already being viewed.</summary>
  static bool IsElsewhere(SnapRequest request) => !request.IsForced && !request.IsViewedFloor;
}
