namespace Camera.Core;

/// <summary>One camera jump, as judged by <see cref="SnapRules"/>.</summary>
public readonly record struct SnapRequest(
  SnapSource Source, bool IsFollow, bool IsForced, bool IsCameraFree, bool IsViewedFloor,
  bool IsPlayerAsking = false);
