/*
 * Returns the battle world's camera manager, or null when no battle world instance has been
 * created.
 */
using GameCore.HotUpdate.Battle.Show;

namespace Camera.Adapters;

internal static class WorldCamera
{
    public static CameraManager? Existing()
    {
        return !BattleShowWorld.IsInstanceCreated ? null : BattleShowWorld.Instance._CameraManager;
    }
}
