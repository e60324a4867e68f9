/*
 * Eases a view toward a target with an exponential step that gives the same result however the
 * time is split into frames. Once every part is within its threshold, the view settles exactly on
 * the target. Blend turns a rate and a frame time into a fraction, and Toward applies that
 * fraction to each part by linear interpolation.
 */
using System;

namespace Camera.Core;

/// <summary>
/// Pulls a <see cref="View"/> towards a target over time, so sudden camera requests ease in
/// instead of snapping.
/// </summary>
public static class Smoothing
{
  /// <summary>How close yaw and pitch must be, in degrees, for smoothing to count as done.</summary>
  public const float CloseDegrees = 0.01f;

  /// <summary>How close height and zoom-out must be to count as done.</summary>
  public const float CloseMetres = 0.001f;

  /// <summary>How close a zoom must be to count as done.</summary>
  public const float CloseZoom = 0.001f;

  /// <summary>
  /// How far towards the target to move this frame, 0..1, from an exponential
  /// approach <c>1 - e^(-rate * deltaTime)</c>. A non-finite or non-positive
  /// <paramref name="rate"/> is instant; a non-finite or non-positive <paramref name="deltaTime"/>
  /// does not move at all.
  /// </summary>
  public static float Blend(float rate, float deltaTime)
  {
    if (!float.IsFinite(rate) || rate <= 0f)
      return 1f; // instant
    if (!float.IsFinite(deltaTime) || deltaTime <= 0f)
      return 0f; // no time has passed - hold where we are
    // Example: rate 10 and deltaTime 0.1 give 1 - e^-1 ≈ 0.632. Two frames of 0.05 leave the same
    // remaining 0.368 of the gap, because e^-0.5 squared is e^-1.
    return 1f - MathF.Exp(-rate * deltaTime);
  }

  /// <summary>Moves <paramref name="current"/> a fraction of the way to
  /// <paramref name="target"/> by <paramref name="rate"/>.</summary>
  public static View Toward(View current, View target, float rate, float deltaTime)
  {
    var blend = Blend(rate, deltaTime);
    // Yaw is interpolated as a plain number with no wrap at 360, so a current of 170 and a target
    // of -170 travel 340 degrees, not 20.
    var stepped = new View(
      Lerp(current.Yaw, target.Yaw, blend),
      Lerp(current.Pitch, target.Pitch, blend),
      Lerp(current.Height, target.Height, blend),
      Lerp(current.ZoomOut, target.ZoomOut, blend));
    // Settle exactly on the target once it is close enough, so the request clears instead of
    // lingering as a sub-threshold rounding.
    return IsClose(stepped, target) ? target : stepped;
  }

  static float Lerp(float from, float to, float blend) => from + (to - from) * blend;

  /// <summary>
  /// Height and zoom-out both use CloseMetres.
  /// </summary>
  static bool IsClose(View a, View b) =>
    MathF.Abs(a.Yaw - b.Yaw) < CloseDegrees &&
    MathF.Abs(a.Pitch - b.Pitch) < CloseDegrees &&
    MathF.Abs(a.Height - b.Height) < CloseMetres &&
    MathF.Abs(a.ZoomOut - b.ZoomOut) < CloseMetres;
}
