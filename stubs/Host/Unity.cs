/*
 * Stand-in for UnityEngine and Cinemachine, which can't be had here: the math types with real math
 * (System.Numerics does the rotations), Component and Transform, and Input and Time, which the
 * host's example (stubs/Example) feeds frame by frame.
 */
using System.Collections.Generic;
using Num = System.Numerics;

namespace UnityEngine
{
    /// <summary>Unity's key numbers, for the keys the plug-in and the game name.</summary>
    public enum KeyCode
    {
        None = 0, Backspace = 8, Tab = 9, Return = 13, Escape = 27, Space = 32, Comma = 44, Minus = 45,
        Period = 46, Alpha0 = 48, Alpha1, Alpha2, Alpha3, Alpha4, Alpha5, Alpha6, Alpha7, Alpha8, Alpha9,
        A = 97, B, C, D, E, F, G, H, I, J, K, L, M, N, O, P, Q, R, S, T, U, V, W, X, Y, Z,
        Delete = 127, Keypad0 = 256, Keypad1, Keypad2, Keypad3, Keypad4, Keypad5, Keypad6, Keypad7, Keypad8,
        Keypad9, KeypadEnter = 271, UpArrow = 273, DownArrow, RightArrow, LeftArrow, Insert, Home, End,
        PageUp, PageDown, F1, F2, F3, F4, F5, F6, F7, F8, F9, F10, F11, F12,
        RightShift = 303, LeftShift, RightControl, LeftControl, RightAlt, LeftAlt,
        Mouse0 = 323, Mouse1, Mouse2, Mouse3, Mouse4, Mouse5, Mouse6,
    }

    /// <summary>The keyboard as the host's example holds it: the keys down this frame and those
    /// that went down in it.</summary>
    public static class Input
    {
        public static readonly HashSet<KeyCode> Held = new();
        public static readonly HashSet<KeyCode> Pressed = new();
        public static bool anyKey => Held.Count > 0;
        public static bool anyKeyDown => Pressed.Count > 0;
        public static bool GetKey(KeyCode key) => Held.Contains(key);
        public static bool GetKeyDown(KeyCode key) => Pressed.Contains(key);
    }

    public static class Time
    {
        public static int frameCount;
        public static float deltaTime;
        public static float unscaledTime;
    }

    public static class Mathf
    {
        public static float Clamp(float value, float min, float max) => value < min ? min : value > max ? max : value;
    }

    public struct Vector2
    {
        public float x, y;
        public Vector2(float x, float y) { this.x = x; this.y = y; }
    }

    public struct Vector3
    {
        public float x, y, z;
        public Vector3(float x, float y, float z) { this.x = x; this.y = y; this.z = z; }
        public static Vector3 zero => new(0, 0, 0);
        public static Vector3 up => new(0, 1, 0);
        public static Vector3 right => new(1, 0, 0);
        public static Vector3 operator +(Vector3 a, Vector3 b) => new(a.x + b.x, a.y + b.y, a.z + b.z);
        public static Vector3 operator -(Vector3 a, Vector3 b) => new(a.x - b.x, a.y - b.y, a.z - b.z);
        public static Vector3 operator *(Vector3 a, float d) => new(a.x * d, a.y * d, a.z * d);
        public static Vector3 operator *(float d, Vector3 a) => a * d;
        public static implicit operator Num.Vector3(Vector3 v) => new(v.x, v.y, v.z);
        public static implicit operator Vector3(Num.Vector3 v) => new(v.X, v.Y, v.Z);
        public override string ToString() => $"({x:0.00}, {y:0.00}, {z:0.00})";
    }

    public struct Quaternion
    {
        public float x, y, z, w;
        public Quaternion(float x, float y, float z, float w) { this.x = x; this.y = y; this.z = z; this.w = w; }
        public static Quaternion identity => new(0, 0, 0, 1);
        static Num.Quaternion Of(Quaternion q) => new(q.x, q.y, q.z, q.w);
        static Quaternion From(Num.Quaternion q) => new(q.X, q.Y, q.Z, q.W);
        const float Radians = System.MathF.PI / 180f;

        public static Quaternion AngleAxis(float degrees, Vector3 axis) =>
            From(Num.Quaternion.CreateFromAxisAngle(Num.Vector3.Normalize(axis), degrees * Radians));

        /// <summary>Unity's order: z, then x, then y, each about the world's axis.</summary>
        public static Quaternion Euler(float x, float y, float z) =>
            AngleAxis(y, Vector3.up) * AngleAxis(x, Vector3.right) * AngleAxis(z, new Vector3(0, 0, 1));

        public static Quaternion operator *(Quaternion a, Quaternion b) => From(Of(a) * Of(b));
        public static Vector3 operator *(Quaternion q, Vector3 v) => Num.Vector3.Transform(v, Of(q));

        /// <summary>The angles Euler takes, each in [0, 360).</summary>
        public Vector3 eulerAngles
        {
            get
            {
                float pitch = System.MathF.Asin(System.Math.Clamp(2f * (w * x - y * z), -1f, 1f));
                float yaw = System.MathF.Atan2(2f * (x * z + w * y), 1f - 2f * (x * x + y * y));
                float roll = System.MathF.Atan2(2f * (x * y + w * z), 1f - 2f * (x * x + z * z));
                return new Vector3(Turn(pitch), Turn(yaw), Turn(roll));
            }
        }

        static float Turn(float radians) => (radians / Radians % 360f + 360f) % 360f;
    }

    public class Transform
    {
        public Vector3 position;
        public Quaternion rotation = Quaternion.identity;
    }

    /// <summary>A Unity object: a native object underneath, with a transform.</summary>
    public class Component : Il2CppInterop.Runtime.InteropTypes.Il2CppObjectBase
    {
        public Transform transform { get; } = new();
    }
}

namespace UnityEngine.EventSystems
{
    public class PointerEventData
    {
        public enum InputButton { Left = 0, Right = 1, Middle = 2 }
        public InputButton button;
        public Vector2 delta;
    }
}

namespace Cinemachine
{
    /// <summary>The follow camera's body: where the camera sits relative to what it follows.</summary>
    public class CinemachineTransposer
    {
        public UnityEngine.Vector3 m_FollowOffset;
    }

    public class CinemachineVirtualCamera : UnityEngine.Component
    {
    }
}
