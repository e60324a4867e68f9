/*
 * Adds a player's orbit push to a target view and clamps each part. Yaw is held to a symmetric
 * limit only when one is set. Pitch is held to a band measured from the base pitch. Height and
 * zoom-out are held to absolute bounds. Rewrap moves a current and target pair by one turn
 * together, keeping the gap between them.
 */
using System;

namespace Camera.Core;

/// <summary>
/// Putting a <see cref="ViewPush"/> on a view, held inside the view's limits.
/// <para/>
/// Pitch is relative to the base pitch the view currently sits at, so its limits are expressed
/// relative to it - see <see cref="PitchRange"/>. Height and ZoomOut are clamped to absolute limits.
/// </summary>
public static class Orbit
{
  /// <summary>
  /// <paramref name="target"/> with <paramref name="push"/> added, held inside
  /// <paramref name="limits"/>. Anything <paramref name="push"/> reaches past that is clamped, not
  /// carried over. <paramref name="basePitch"/> is what the pitch limits are measured against (see
  /// <see cref="PitchRange"/>).
  /// </summary>
  public static View Aim(View target, ViewPush push, ViewLimits limits, float basePitch)
  {
    var yaw = target.Yaw + Finite(push.Yaw);

    var (pitchMin, pitchMax) = PitchRange(limits, basePitch);
    // Yaw is absolute, so with no limit it can leave (-180, 180].
    if (limits.IsYawLimited)
      yaw = Math.Clamp(yaw, -limits.YawLimit, limits.YawLimit);

    return new View(
      yaw,
      Math.Clamp(target.Pitch + Finite(push.Pitch), pitchMin, pitchMax),
      Math.Clamp(target.Height + Finite(push.Height), limits.HeightMin, limits.HeightMax),
      Math.Clamp(target.ZoomOut + Finite(push.ZoomOut), limits.ZoomOutMin, limits.ZoomOutMax));
  }

  /// <summary>
  /// The band a pushed pitch is allowed to sit in, relative to <paramref name="basePitch"/>. A
  /// non-finite or non-positive <paramref name="basePitch"/>, or one at or past 90 degrees, pins the
  /// band to zero width. Either way zero always falls between the sides.
  /// </summary>
  public static (float Min, float Max) PitchRange(ViewLimits limits, float basePitch)
  {
    // With this zero-width band, Aim returns a pitch of 0 and drops both the target pitch and the
    // push.
    if (!float.IsFinite(basePitch) || basePitch <= 0f || basePitch >= 90f)
      return (0f, 0f);

    // Example: limits 10..60 with base 30 give (-20, 30). Limits 40..60 with base 30 give (0, 30),
    // because Min and Max pull the base itself into the band.
    return (
      Math.Min(limits.PitchMin, basePitch) - basePitch,
      Math.Max(limits.PitchMax, basePitch) - basePitch);
  }

  /// <summary>
  /// <paramref name="current"/> and <paramref name="target"/> both shifted by one turn when the
  /// target's yaw lies outside (-180, 180], so the pair keeps its difference. Both are returned
  /// unchanged otherwise.
  /// </summary>
  public static (View Current, View Target) Rewrap(View current, View target)
  {
    // Example: a target yaw of 190 shifts by -360 to -170, and a current of 175 moves to -185. A
    // yaw of exactly -180 becomes 180. Only one turn is applied, so a yaw past 540 stays outside
    // the range.
    var turns = target.Yaw > 180f ? -360f : target.Yaw <= -180f ? 360f : 0f;
    if (turns == 0f)
      return (current, target);

    return (current with { Yaw = current.Yaw + turns }, target with { Yaw = target.Yaw + turns });
  }

  /// <summary>
  /// A non-finite part of a push counts as no push at all.
  /// </summary>
  static float Finite(float value) => float.IsFinite(value) ? value : 0f;
}
