/*
 * Declares the enums the camera code shares; each one's first member is zero, so an unset field
 * reads as None or NotAJump.
 */
namespace Camera.Core;

public enum DragButton
{
    None,
    Right,
    Middle
}
public enum KeyChoiceKind
{
    None,
    Game,
    Named
}
public enum SnapSource
{
    None,
    Stairs,
    StairsArrival,
    MenuClose,
    BuildExit,
    CameraToggle,
    GameCameraKey,
    Cutscene,
    PhotoMode,
    WorldStart,
    TutorialDoor,
    MapTravel
}
public enum SnapVerdict
{
    NotAJump,
    Allowed,
    Kept,
    PlayerAsked,
    GameNeedsCamera,
    AnotherFloor
}
public enum Suspension
{
    None,
    Soft,
    Hard
}
