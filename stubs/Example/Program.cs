/*
 * The host's example: does what BepInEx and the game would do for the plug-in, and no more. It lays
 * out a BepInEx folder under FOLDER, registers Exiled's Toolkit when asked (--toolkit), loads the
 * real plug-in as the chainloader would, starts a world and then runs the game's frames (60 a
 * second) from the commands on standard input, one a line, printing the camera's state after each:
 *
 *   hold KEY[+KEY] SECONDS   hold keys (Unity names)      press KEY       one frame with a key down
 *   wait SECONDS             frames with no input         wheel NOTCHES   turn the scroll wheel
 *   drag BUTTON DX DY        drag with Left, Right or Middle by DX, DY pixels
 *   stairs FLOOR             the character takes stairs   menu            an object's menu closes
 *   build on|off             build mode                   photo on|off    photo mode
 *   subcamera on|off         a sub camera                 deathzoom on|off the death zoom
 *   cutscene | door | button a cutscene, the tutorial door, the camera button on the screen
 *   travel MAP | return      map travel and back          world           a new world starts
 *   input on|off | textbox on|off | webmenu on|off | panel on|off | typing on|off
 *                            the game's input, a text box, a web menu or a panel taking keys, typing
 *   rebind ACTION            the game's key settings wait for a new key for ACTION
 *   set SECTION.KEY VALUE    change a setting, as the toolkit's settings page would
 */
using System;
using System.IO;
using BepInEx;
using BepInEx.Unity.IL2CPP;
using GameCore.HotUpdate;
using GameCore.HotUpdate.Battle.Logic;
using GameCore.HotUpdate.Battle.Show;
using GameCore.HotUpdate.ReduxUI;
using GameCore.Scripts;
using UnityEngine;
using UnityEngine.EventSystems;

if (args.Length == 0)
{
    Console.Error.WriteLine("usage: Example FOLDER [--toolkit] < commands");
    return 2;
}
Paths.BepInExRootPath = Path.Combine(args[0], "BepInEx");
Directory.CreateDirectory(Path.Combine(Paths.BepInExRootPath, "plugins"));
Directory.CreateDirectory(Paths.ConfigPath);
if (Array.IndexOf(args, "--toolkit") > 0)
{
    IL2CPPChainloader.Instance.Plugins["com.dev.survivallog.exiledtoolkit"] = new PluginInfo();
}
var plugin = new Camera.Plugin();
IL2CPPChainloader.Instance.Plugins["com.dev.survivallog.camera"] = new PluginInfo();
plugin.Load();

var hotKeys = new HotKeyManager();
var touch = new CameraTouch();
BattleShowWorld.Start(1);
CameraManager camera = BattleShowWorld.Instance._CameraManager;
Frames(0);

for (string line; (line = Console.ReadLine()) != null;)
{
    string[] word = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
    if (word.Length == 0 || word[0].StartsWith('#')) continue;
    bool isOn = word.Length > 1 && word[1] == "on";
    switch (word[0])
    {
        case "hold" or "press":
            foreach (string key in word[1].Split('+')) Input.Pressed.Add(Key(key));
            Input.Held.UnionWith(Input.Pressed);
            Frames(word[0] == "hold" ? float.Parse(word[2]) : 0);
            Input.Held.Clear();
            break;
        case "wait": Frames(float.Parse(word[1])); break;
        case "wheel": camera.OnScrollWheel(float.Parse(word[1])); Frames(0); break;
        case "drag":
            var drag = new PointerEventData { button = Enum.Parse<PointerEventData.InputButton>(word[1], true) };
            touch.OnBeginDrag(drag);
            drag.delta = new Vector2(float.Parse(word[2]), float.Parse(word[3]));
            touch.OnDrag(drag);
            Frames(0);
            touch.OnEndDrag(drag);
            break;
        case "stairs": new AE_FloorMove(int.Parse(word[1])).Run(); new AE_FloorTeleport().Run(); Frames(0); break;
        case "menu": new Reducer_Web_SelectMenu().TryReturnToPlayerFloor(); Frames(0); break;
        case "build": if (isOn) camera.EnterInstallPlanMode(); else camera.OnExitInstallPlanMode(); Frames(0); break;
        case "photo": if (isOn) camera.EnterPhotoMode(); else camera.ExitPhotoMode(); Frames(0); break;
        case "subcamera": camera._isSubCameraActive_k__BackingField = isOn; Frames(0); break;
        case "deathzoom": camera.__isDeadZooming_k__BackingField = isOn; Frames(0); break;
        case "cutscene": camera.SetFollowTargetForCutscene(); Frames(0); break;
        case "door": new Guide_PlayDoorAnimation().Update(); Frames(0); break;
        case "button": new Ac_CoreUI0_CameraMode().SendAction(); Frames(0); break;
        case "travel": new AE_MoveMap(int.Parse(word[1])).Run(); Frames(0); break;
        case "return": new AE_Exit2Start().Run(); Frames(0); break;
        case "world": BattleShowWorld.Start(1); Frames(0); break;
        case "input": hotKeys._isInputDisabled = !isOn; Frames(0); break;
        case "textbox": HotKeyManager.IsTextBoxFocused = isOn; Frames(0); break;
        case "webmenu": BaseSingleton<ReduxUISystem>.Instance.GetWebUILayer().IsKeyboardEnabled = isOn; Frames(0); break;
        case "panel": ContainerTabHotKey.IsPanelOpen = isOn; Frames(0); break;
        case "typing": ExiledToolkit.Typing.IsActive = isOn; Frames(0); break;
        case "rebind": hotKeys.ListenForKey(Enum.Parse<HotKeyAction>(word[1], true)); Frames(0); break;
        case "set":
            string[] setting = word[1].Split('.');
            var entry = plugin.Config[setting[0], setting[1]];
            entry.BoxedValue = System.ComponentModel.TypeDescriptor.GetConverter(entry.DefaultValue.GetType())
                .ConvertFromInvariantString(word[2]);
            Frames(0);
            break;
        default: Console.WriteLine($"unknown command: {line}"); continue;
    }
    Console.WriteLine($"> {line}");
    Console.WriteLine(State());
}
return 0;

static KeyCode Key(string name) => Enum.Parse<KeyCode>(name, true);

// At least one frame; one more for each sixtieth of a second.
void Frames(float seconds)
{
    for (var frame = 0; frame < Math.Max(1, (int)Math.Round(seconds * 60)); frame++)
    {
        Time.frameCount++;
        Time.deltaTime = 1f / 60f;
        Time.unscaledTime += Time.deltaTime;
        hotKeys.Update();
        camera.Update();
        Input.Pressed.Clear();
    }
}

string State()
{
    Vector3 follow = camera.FollowCamera.transform.rotation.eulerAngles;
    Vector3 free = camera._FreeCamera_k__BackingField.transform.rotation.eulerAngles;
    return $"  {camera.cameraMode} on {camera._mapConfigId_k__BackingField}, character on {BattleShowWorld.Instance.CharacterFloor}"
        + $" | follow: yaw {follow.y:0.0} pitch {follow.x:0.0} offset {camera._followTransposer.m_FollowOffset} fov {camera._targetFollowFOV_k__BackingField:0.0}"
        + $" | free: position {camera._FreeCamera_k__BackingField.transform.position} yaw {free.y:0.0} pitch {free.x:0.0} fov {camera._targetFreeFOV_k__BackingField:0.0}";
}
