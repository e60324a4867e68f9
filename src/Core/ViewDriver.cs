/*
 * Turns held keys, mouse motion and wheel notches into per-frame ViewPush deltas. ViewDriver folds
 * those deltas into a target View each step and eases Current toward it. Suspensions maps camera
 * flags to a suspension level, which decides whether Step accumulates input, eases back to default
 * or snaps to default. Use swaps the limits and smoothing rate mid-game, and Forget clears both
 * views after a save reload.
 */
using System;

namespace Camera.Core;

/// 视角：orbit 的坐标（偏航、俯仰、抬高）加上缩放。
public readonly record struct View(float Yaw, float Pitch, float Height, float ZoomOut = 0f) {
  public static View Default => new(0, 0, 0);
  public bool IsDefault => Yaw == 0 && Pitch == 0 && Height == 0 && ZoomOut == 0;
}

/// 一帧新增的量，每帧算，不累积。
public readonly record struct ViewPush(float Yaw, float Pitch, float Height, float ZoomOut = 0f) {
  public static ViewPush None => new(0, 0, 0);
  public static ViewPush operator +(ViewPush a, ViewPush b) =>
    new(a.Yaw + b.Yaw, a.Pitch + b.Pitch, a.Height + b.Height, a.ZoomOut + b.ZoomOut);
}

public readonly record struct CameraFlags(
  bool IsPhotoMode,
  bool IsSubCameraActive,
  bool IsDeadZooming,
  bool IsBuilding
);

public static class Suspensions {
  /// 建造态不是「那边没在用相机」也不是「玩家转身走开」，按没按把握不定，所以不写死。
  public const bool AllowInBuildModeByDefault = true;

  /// 照片模式、子相机、死亡拉镜时硬挂起；建造态按设置决定是否软挂起。
  public static Suspension Of(CameraFlags flags, bool allowInBuildMode) {
    if (flags.IsPhotoMode || flags.IsSubCameraActive || flags.IsDeadZooming) return Suspension.Hard;
    // Building gives Soft only when building mode is disallowed: IsBuilding true with
    // allowInBuildMode false yields Soft, and with it true yields None.
    return !flags.IsBuilding || allowInBuildMode ? Suspension.None : Suspension.Soft;
  }
}

/// 缓动以 deltaTime 为单位。
public sealed class ViewDriver(ViewLimits limits, float smoothingRate) {
  ViewLimits _limits = limits;
  float _smoothingRate = smoothingRate;

  /// 改设置时只换配置，手停在哪还在哪。
  public void Use(ViewLimits limits, float smoothingRate) {
    _limits = limits;
    _smoothingRate = smoothingRate;
  }

  /// 存档重读之后调一次：上一段游戏的视角不该带进来。
  public void Forget() {
    Target = View.Default;
    Current = View.Default;
  }

  public View Target { get; private set; } = View.Default;

  /// 真正画到相机上的那一份。
  public View Current { get; private set; } = View.Default;

  /// 未挂起时：这一拍的输入并进目标、重绕、跟过去。
  /// 硬挂起：直接归位。软挂起：目标不动，Current 缓回默认。
  public View Step(
    ViewPush push,
    bool isResetPressed,
    Suspension suspension,
    float basePitch,
    float deltaTime
  ) {
    // Target is left untouched here, so aiming resumes from the same place once the hard
    // suspension ends.
    if (suspension == Suspension.Hard) {
      Current = View.Default;
      return Current;
    }

    if (suspension == Suspension.None) {
      // A reset replaces Target outright and discards this frame's push.
      Target = isResetPressed ? View.Default : Orbit.Aim(Target, push, _limits, basePitch);
      (Current, Target) = Orbit.Rewrap(Current, Target);
    }

    // Under Soft, Target is kept while Current eases toward default, so the held aim returns
    // smoothly when the suspension lifts.
    Current = Smoothing.Toward(Current, suspension == Suspension.None ? Target : View.Default, _smoothingRate, deltaTime);
    return Current;
  }
}

public readonly record struct HeldKeys(bool RotateLeft, bool RotateRight, bool TiltUp, bool TiltDown, bool Raise, bool Lower) {
  public bool IsAny => RotateLeft || RotateRight || TiltUp || TiltDown || Raise || Lower;
}

/// 三把速度（长度 / 秒、度 / 秒）。
public readonly record struct KeySpeeds(float RotateDegreesPerSecond, float TiltDegreesPerSecond, float MetresPerSecond);

/// <summary>
/// Key deltas are scaled by deltaTime, while mouse deltas are scaled only by sensitivity.
/// </summary>
public static class ViewInput {
  /// 缩放滚轮的「格」按 ±5 钳住。
  public const float MostNotches = 5f;

  /// 按键与滚轮有意给同一份正负两位，驱动里没必要懂输入从哪儿来。
  public static ViewPush FromKeys(HeldKeys held, KeySpeeds speeds, float deltaTime) => new(
    Axis(held.RotateRight, held.RotateLeft) * speeds.RotateDegreesPerSecond * deltaTime,
    Axis(held.TiltUp, held.TiltDown) * speeds.TiltDegreesPerSecond * deltaTime,
    Axis(held.Raise, held.Lower) * speeds.MetresPerSecond * deltaTime
  );

  /// 带灵敏度，否则两处手感会差一截。
  public static ViewPush FromMouse(float deltaX, float deltaY, float sensitivity, bool isXInverted, bool isYInverted) =>
    new(
      (isXInverted ? -deltaX : deltaX) * sensitivity,
      (isYInverted ? deltaY : -deltaY) * sensitivity,
      0
    );

  /// 半径按乘法缩放，每格 10%；取对数后可按加法累积。
  public static readonly float ZoomOutPerNotch = MathF.Log(1.1f);

  /// ZoomOutPerNotch 取反：往下滚多走，log 半径按加法升回去精确抵消。
  public static ViewPush FromScroll(float notches, float scrollSpeed) {
    // 非有限值（无穷 / NaN）直接丢掉：Clamp 钳不住 NaN。
    if (!float.IsFinite(notches)) return ViewPush.None;
    // Example: 2 notches at scroll speed 1 give about -2 × 0.0953 ≈ -0.19 ZoomOut, and 8 notches
    // are clamped to 5 first.
    return new(0, 0, 0, -Math.Clamp(notches, -MostNotches, MostNotches) * ZoomOutPerNotch * scrollSpeed);
  }

  /// <summary>
  /// Holding both opposing keys yields 0, so they cancel out.
  /// </summary>
  static float Axis(bool isPositiveHeld, bool isNegativeHeld) =>
    (isPositiveHeld ? 1f : 0f) - (isNegativeHeld ? 1f : 0f);
}
