/*
 * Stand-in for the game's own classes, which can't be had here: only the members the plug-in
 * touches, behaving as its comments say the game does, in plain form. One world holds the
 * character (a floor, or a map) and the camera manager. The camera follows the character
 * (LockPlayer) or looks freely at a floor (FreeView, the default mode); the game's floor keys, the
 * camera button and its center key, stairs, menus, build mode, photo mode, cutscenes, the tutorial
 * door and map travel each call SetCameraMode the way the game would. The host's example
 * (stubs/Example) calls the per-frame updates.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Cinemachine;
using GameCore.HotUpdate.Battle.Logic;
using GameCore.HotUpdate.Battle.Show;
using GameCore.HotUpdate.ReduxUI;
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.InteropTypes;
using UnityEngine;

namespace GameCore.HotUpdate
{
    public enum HotKeyAction { CenterCamera, RotateCameraLeft, RotateCameraRight, Floor1, Floor2, Floor3 }

    public class BaseSingleton<T> where T : new()
    {
        private static T _instance;
        public static bool IsInstanceCreated => _instance != null;
        public static T Instance => _instance ??= new T();
    }

    /// <summary>The game's key binds and its per-frame key handling.</summary>
    public class HotKeyManager : Il2CppObjectBase
    {
        /// <summary>
        /// The action whose key the settings page listens for (its number plus one, 0 for none)
        /// is a native field that the game's managed side does not show.
        /// </summary>
        private const int ListeningActionOffset = 16;

        private static readonly Dictionary<HotKeyAction, KeyCode> Binds = new()
        {
            [HotKeyAction.CenterCamera] = KeyCode.Space,
            [HotKeyAction.RotateCameraLeft] = KeyCode.Period,
            [HotKeyAction.RotateCameraRight] = KeyCode.Comma,
            [HotKeyAction.Floor1] = KeyCode.F1,
            [HotKeyAction.Floor2] = KeyCode.F2,
            [HotKeyAction.Floor3] = KeyCode.F3,
        };

        static HotKeyManager() => IL2CPP.RegisterField(typeof(HotKeyManager), "_listeningAction", ListeningActionOffset);

        public bool _isInputDisabled;
        private KeyCode _newKey;

        /// <summary>Whether a text box of the game's own UI has focus.</summary>
        public static bool IsTextBoxFocused;

        public static KeyCode Bind(HotKeyAction action) => Binds.GetValueOrDefault(action);

        public static bool IsUGUIInputFocused() => IsTextBoxFocused;

        /// <summary>The key settings page waits for the next key for this action.</summary>
        public void ListenForKey(HotKeyAction action) => Marshal.WriteIntPtr(Pointer + ListeningActionOffset, (IntPtr)((int)action + 1));

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Update()
        {
            if (_isInputDisabled) return;
            int listening = (int)Marshal.ReadIntPtr(Pointer + ListeningActionOffset);
            if (listening != 0)
            {
                // The key held becomes the action's key once it is let go, and the settings are saved.
                foreach (KeyCode key in Input.Held) _newKey = key;
                if (Input.anyKey || _newKey == KeyCode.None) return;
                Binds[(HotKeyAction)(listening - 1)] = _newKey;
                _newKey = KeyCode.None;
                Marshal.WriteIntPtr(Pointer + ListeningActionOffset, IntPtr.Zero);
                BaseSingleton<SettingManager>.Instance.SaveSetting();
                return;
            }
            if (!BattleShowWorld.IsInstanceCreated || IsTextBoxFocused) return;
            if (Input.GetKeyDown(Bind(HotKeyAction.CenterCamera))) LogicAdapter.OnCameraModeChanged();
            for (var floor = 1; floor <= 3; floor++)
            {
                if (Input.GetKeyDown(Bind(HotKeyAction.Floor1 + floor - 1)))
                    BattleShowWorld.Instance._CameraManager.SetCameraMode(CameraMode.FreeView, floor, false);
            }
        }
    }

    public class SettingManager
    {
        /// <summary>The binds are kept by HotKeyManager; saving them to disk is not stood in for.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SaveSetting() { }
    }

    /// <summary>The tutorial's door scene, which moves the camera to the character.</summary>
    public class Guide_PlayDoorAnimation
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Update() => BattleShowWorld.Instance.FollowCharacter(true);
    }
}

namespace GameCore.HotUpdate.Battle.Show
{
    public enum CameraMode { FreeView, LockPlayer }

    /// <summary>One world: the character and the camera.</summary>
    public class BattleShowWorld
    {
        /// <summary>How high one floor is over the one below it.</summary>
        public const float FloorHeight = 5f;

        public static bool IsInstanceCreated => Instance != null;
        public static BattleShowWorld Instance { get; private set; }

        public readonly CameraManager _CameraManager;
        public int CharacterFloor = 1;
        public Vector3 CharacterPosition => new(0, CharacterFloor * FloorHeight, 0);

        private BattleShowWorld(CameraManager camera) => _CameraManager = camera;

        /// <summary>A world starts: the camera object stays, and is set up for the new world.</summary>
        public static BattleShowWorld Start(int floor)
        {
            Instance = new BattleShowWorld(Instance?._CameraManager ?? new CameraManager()) { CharacterFloor = floor };
            Instance._CameraManager.Initialize();
            Instance._CameraManager.StartBattle();
            return Instance;
        }

        public void FollowCharacter(bool forced) => _CameraManager.SetCameraMode(CameraMode.LockPlayer, CharacterFloor, forced);
    }

    public class CameraManager : Il2CppObjectBase
    {
        /// <summary>The game's angle, as the camera object is made.</summary>
        public const float GamePitch = 45f;
        private const float YawDegreesPerSecond = 90f;
        private const float GameFov = 40f;

        public CameraMode _cameraMode_k__BackingField;
        public int _mapConfigId_k__BackingField;
        public bool _isPhotoMode, _isSubCameraActive_k__BackingField, __isDeadZooming_k__BackingField;
        public bool _IsInstallPlanMode_k__BackingField, __isPlanModeActive_k__BackingField;
        public bool isKeyboardMoveBlocked, isRebindListening;
        public readonly CinemachineVirtualCamera FollowCamera = new();
        public readonly CinemachineTransposer _followTransposer = new();
        public readonly Component _FreeCamera_k__BackingField = new();
        public Vector3 _targetCameraPosition_k__BackingField, _minWorldPosition_k__BackingField, _maxWorldPosition_k__BackingField;
        public Quaternion _yawRotation = Quaternion.identity;
        public Vector3 _baseFollowOffset, _gmRaiseOffset, _peekOffset;
        public float _yawTargetDir;
        public float _currentFollowFOV_k__BackingField, _targetFollowFOV_k__BackingField;
        public float _currentFreeFOV_k__BackingField, _targetFreeFOV_k__BackingField;

        public CameraManager() => FollowCamera.transform.rotation = Quaternion.Euler(GamePitch, 0, 0);

        public CameraMode cameraMode => _cameraMode_k__BackingField;
        public float targetFollowFOV { get => _targetFollowFOV_k__BackingField; set => _targetFollowFOV_k__BackingField = value; }
        public float targetFreeFOV { get => _targetFreeFOV_k__BackingField; set => _targetFreeFOV_k__BackingField = value; }

        /// <summary>Sets up the camera for a world; the camera object keeps the rotation it has.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Initialize()
        {
            _yawRotation = Quaternion.identity;
            _baseFollowOffset = new Vector3(0, 10, -10);
            _gmRaiseOffset = _peekOffset = Vector3.zero;
            _currentFollowFOV_k__BackingField = _targetFollowFOV_k__BackingField = GameFov;
            _currentFreeFOV_k__BackingField = _targetFreeFOV_k__BackingField = GameFov;
            _minWorldPosition_k__BackingField = new Vector3(-20, 0, -20);
            _maxWorldPosition_k__BackingField = new Vector3(20, 0, 20);
            _cameraMode_k__BackingField = default;
            _isPhotoMode = _isSubCameraActive_k__BackingField = __isDeadZooming_k__BackingField = false;
            _IsInstallPlanMode_k__BackingField = __isPlanModeActive_k__BackingField = false;
            RebuildFollowOffset();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void StartBattle() => BattleShowWorld.Instance.FollowCharacter(true);

        /// <summary>
        /// Follows the character, or looks freely at a floor or map from over the character's
        /// spot, with the follow camera's rotation.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetCameraMode(CameraMode mode, int mapConfigId, bool forced)
        {
            _cameraMode_k__BackingField = mode;
            _mapConfigId_k__BackingField = mapConfigId;
            if (mode != CameraMode.FreeView) return;
            _targetCameraPosition_k__BackingField = new Vector3(0, mapConfigId * BattleShowWorld.FloorHeight, 0) + _followTransposer.m_FollowOffset;
            _FreeCamera_k__BackingField.transform.position = _targetCameraPosition_k__BackingField;
            _FreeCamera_k__BackingField.transform.rotation = FollowCamera.transform.rotation;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RebuildFollowOffset() => _followTransposer.m_FollowOffset = _yawRotation * (_baseFollowOffset + _gmRaiseOffset) + _peekOffset;

        /// <summary>The game's rotate keys turn its yaw.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ReadCameraYawInput() =>
            _yawTargetDir = (Input.GetKey(HotKeyManager.Bind(HotKeyAction.RotateCameraRight)) ? 1f : 0f)
                - (Input.GetKey(HotKeyManager.Bind(HotKeyAction.RotateCameraLeft)) ? 1f : 0f);

        /// <summary>The game's lens zoom: each notch narrows the view of the mode in use.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnScrollWheel(float notches)
        {
            if (cameraMode == CameraMode.FreeView) targetFreeFOV = Mathf.Clamp(targetFreeFOV - notches * 2f, 20f, 60f);
            else targetFollowFOV = Mathf.Clamp(targetFollowFOV - notches * 2f, 20f, 60f);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Update()
        {
            ReadCameraYawInput();
            if (_yawTargetDir != 0f)
            {
                Quaternion turn = Quaternion.AngleAxis(_yawTargetDir * YawDegreesPerSecond * Time.deltaTime, Vector3.up);
                _yawRotation = turn * _yawRotation;
                FollowCamera.transform.rotation = turn * FollowCamera.transform.rotation;
                RebuildFollowOffset();
            }
            _currentFollowFOV_k__BackingField = _targetFollowFOV_k__BackingField;
            _currentFreeFOV_k__BackingField = _targetFreeFOV_k__BackingField;
            // The follow camera sits at the character plus the follow offset; the free one at its target.
            FollowCamera.transform.position = BattleShowWorld.Instance.CharacterPosition + _followTransposer.m_FollowOffset;
            _FreeCamera_k__BackingField.transform.position = _targetCameraPosition_k__BackingField;
        }

        public void EnterInstallPlanMode() => _IsInstallPlanMode_k__BackingField = true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnExitInstallPlanMode()
        {
            _IsInstallPlanMode_k__BackingField = false;
            BattleShowWorld.Instance.FollowCharacter(false);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void EnterPhotoMode()
        {
            _isPhotoMode = true;
            BattleShowWorld.Instance.FollowCharacter(true);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ExitPhotoMode()
        {
            _isPhotoMode = false;
            BattleShowWorld.Instance.FollowCharacter(true);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetFollowTargetForCutscene() => BattleShowWorld.Instance.FollowCharacter(true);
    }
}

namespace GameCore.Scripts
{
    /// <summary>The screen's drag handler: the game pans the free camera with a drag.</summary>
    public class CameraTouch
    {
        private const float PanPerPixel = 0.05f;
        public bool isOnDrag;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnBeginDrag(UnityEngine.EventSystems.PointerEventData eventData) => isOnDrag = true;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnDrag(UnityEngine.EventSystems.PointerEventData eventData)
        {
            CameraManager camera = BattleShowWorld.Instance._CameraManager;
            camera._targetCameraPosition_k__BackingField -= new Vector3(eventData.delta.x, 0, eventData.delta.y) * PanPerPixel;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OnEndDrag(UnityEngine.EventSystems.PointerEventData eventData) => isOnDrag = false;
    }
}

namespace GameCore.HotUpdate.Battle.Logic
{
    /// <summary>The character takes stairs or a ladder; the camera goes with them.</summary>
    public class AE_FloorMove
    {
        private readonly int _floor;
        public AE_FloorMove(int floor) => _floor = floor;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Run()
        {
            BattleShowWorld.Instance.CharacterFloor = _floor;
            BattleShowWorld.Instance.FollowCharacter(false);
        }
    }

    /// <summary>The character comes out on the new floor.</summary>
    public class AE_FloorTeleport
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Run() => BattleShowWorld.Instance.FollowCharacter(false);
    }

    /// <summary>The character travels to another map.</summary>
    public class AE_MoveMap
    {
        private readonly int _map;
        public AE_MoveMap(int map) => _map = map;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Run()
        {
            BattleShowWorld.Instance.CharacterFloor = _map;
            BattleShowWorld.Instance.FollowCharacter(true);
        }
    }

    /// <summary>The character returns from a map to the start.</summary>
    public class AE_Exit2Start
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Run()
        {
            BattleShowWorld.Instance.CharacterFloor = 1;
            BattleShowWorld.Instance.FollowCharacter(true);
        }
    }

    public static class LogicAdapter
    {
        /// <summary>The game's camera key: it sends the camera mode action the button sends.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void OnCameraModeChanged() => new Ac_CoreUI0_CameraMode().SendAction();
    }
}

namespace GameCore.HotUpdate.ReduxUI
{
    public class ReduxUISystem
    {
        private readonly WebUILayer _layer = new();
        public WebUILayer GetWebUILayer() => _layer;
    }

    public class WebUILayer
    {
        /// <summary>Whether a web menu takes the keys.</summary>
        public bool IsKeyboardEnabled;
    }

    public static class ContainerTabHotKey
    {
        public static bool IsPanelOpen;
        public static bool IsAnyPanelOpen() => IsPanelOpen;
    }

    /// <summary>An object's menu: when it closes, the camera goes back to the character's floor.</summary>
    public class Reducer_Web_SelectMenu
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void TryReturnToPlayerFloor() => BattleShowWorld.Instance.FollowCharacter(false);
    }

    /// <summary>The camera button's action: free view on the viewed floor, or following again.</summary>
    public class Ac_CoreUI0_CameraMode
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SendAction() => new Reducer_Web_CoreUI0().Trigger_RA_CameraMode();
    }

    public class Ac_CoreUI1_CameraMode
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SendAction() => new Reducer_Web_CoreUI1().Trigger_RA_CameraMode();
    }

    public class Reducer_Web_CoreUI0
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Trigger_RA_CameraMode() => ToggleCameraMode();

        internal static void ToggleCameraMode()
        {
            BattleShowWorld world = BattleShowWorld.Instance;
            CameraManager camera = world._CameraManager;
            if (camera.cameraMode == CameraMode.FreeView) world.FollowCharacter(false);
            else camera.SetCameraMode(CameraMode.FreeView, camera._mapConfigId_k__BackingField, false);
        }
    }

    public class Reducer_Web_CoreUI1
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Trigger_RA_CameraMode() => Reducer_Web_CoreUI0.ToggleCameraMode();
    }
}
