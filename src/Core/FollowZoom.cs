/*
 * Returns the logical and of the two flags; either one false gives false.
 */
namespace Camera.Core
{
    // Whether a follow request carries the zoom back: only while the camera still follows.
    public static class FollowZoom
    {
        public static bool ShouldCarry(bool isFollowRequest, bool isFollowing)
            => isFollowRequest && isFollowing;
    }
}
