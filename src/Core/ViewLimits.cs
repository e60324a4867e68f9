/*
 * holds the allowed yaw, pitch, height and zoom ranges; From turns raw settings into ranges that
 * can be clamped to, putting defaults in place of non-finite input, and the two properties tell
 * callers whether yaw or zoom is limited at all.
 */
using System;

namespace Camera.Core;

public sealed record ViewLimits(
    float YawLimit, float PitchMin, float PitchMax, float HeightMin, float HeightMax,
    // how far a mouse scroll may pull the camera in and out, as the log of a multiplier on its distance from the focus
    float ZoomOutMin = 0f, float ZoomOutMax = 0f)
{
    // the ends of the pitch range
    public const float SteepestPitch = 89f;
    public const float FlattestPitch = 5f;
    public const float LowestHeight = -50f;
    public const float HighestHeight = 100f;
    // how close in and how far out the camera may go, as multiples of its distance
    public const float NearestDistance = 0.2f;
    public const float FarthestDistance = 10f;

    // the pitch ends come in whatever order; this sorts them so there is a range to clamp to. the heights and the zoom ends are clamped, the zoom ends taken in log form
    public static ViewLimits From(float yawLimit, float pitchMin, float pitchMax, float heightMin, float heightMax,
        float closest = 1f, float farthest = 1f)
    {
        var yaw = Finite(yawLimit, fallback: 0f);
        // 0, NaN or half a turn and more all mean "no limit"
        var limit = yaw <= 0f || yaw >= 180f ? 0f : yaw;
        // e.g. pitchMin 90 and pitchMax 3 become 89 and 5, which the Min and Max below turn into
        // the range 5 to 89
        var pitchA = Math.Clamp(Finite(pitchMin, fallback: 25f), FlattestPitch, SteepestPitch);
        var pitchB = Math.Clamp(Finite(pitchMax, fallback: 85f), FlattestPitch, SteepestPitch);
        // heightMin may go no lower than -50 and heightMax no higher than 100, each pinned to its
        // own side of zero; closest 0.5 and farthest 3 give zoom ends near -0.69 and 1.10
        return new ViewLimits(
            limit,
            Math.Min(pitchA, pitchB), Math.Max(pitchA, pitchB),
            Math.Clamp(Finite(heightMin, fallback: 0f), LowestHeight, 0f),
            Math.Clamp(Finite(heightMax, fallback: 0f), 0f, HighestHeight),
            MathF.Log(Math.Clamp(Finite(closest, fallback: 1f), NearestDistance, 1f)),
            MathF.Log(Math.Clamp(Finite(farthest, fallback: 1f), 1f, FarthestDistance)));
    }

    public bool IsYawLimited => YawLimit > 0f;

    // scrolling does anything only when at least one end reaches past 1x
    public bool CanZoom => ZoomOutMin < 0f || ZoomOutMax > 0f;

    // a saved or read-off value may be NaN or infinite
    static float Finite(float value, float fallback) => float.IsFinite(value) ? value : fallback;
}
