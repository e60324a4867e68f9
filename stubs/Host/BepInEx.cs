/*
 * Stand-in for BepInEx (IL2CPP), which can't be had here: the plug-in attributes and base class,
 * the folders, the log sources, the config file with its entries, and the chainloader's list of
 * loaded plug-ins. The host's example (stubs/Example) lays out the folders and loads the plug-in.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace BepInEx
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class BepInPlugin : Attribute
    {
        /// <summary>
        /// The version is dropped in this stub, unlike BepInEx, which keeps it as the Version
        /// property.
        /// </summary>
        public BepInPlugin(string GUID, string Name, string Version) => (this.GUID, this.Name) = (GUID, Name);
        public string GUID { get; }
        public string Name { get; }
    }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class BepInDependency : Attribute
    {
        [Flags]
        public enum DependencyFlags { HardDependency = 1, SoftDependency = 2 }

        /// <summary>
        /// Both arguments are ignored in this stub, unlike BepInEx, which keeps them to order and
        /// check plug-ins.
        /// </summary>
        public BepInDependency(string DependencyGUID, DependencyFlags Flags = DependencyFlags.HardDependency) { }
    }

    public static class Paths
    {
        /// <summary>
        /// This stub lets anyone set the root; in BepInEx the setter is not public.
        /// </summary>
        public static string BepInExRootPath { get; set; } = "BepInEx";
        public static string ConfigPath => Path.Combine(BepInExRootPath, "config");
    }

    public sealed class PluginInfo
    {
    }
}

namespace BepInEx.Logging
{
    public static class Logger
    {
        public static ManualLogSource CreateLogSource(string sourceName) => new(sourceName);
    }

    /// <summary>Writes to the console and to LogOutput.log in the BepInEx folder.</summary>
    public sealed class ManualLogSource
    {
        private static readonly object Gate = new();
        private readonly string _name;

        public ManualLogSource(string sourceName) => _name = sourceName;

        public void LogInfo(object data) => Log("Info", data);
        public void LogWarning(object data) => Log("Warning", data);
        public void LogError(object data) => Log("Error", data);

        private void Log(string level, object data)
        {
            string line = $"[{level,-7}:{_name,10}] {data}";
            lock (Gate)
            {
                Console.WriteLine(line);
                File.AppendAllText(Path.Combine(Paths.BepInExRootPath, "LogOutput.log"), line + Environment.NewLine);
            }
        }
    }
}

namespace BepInEx.Configuration
{
    public sealed class ConfigDescription
    {
        /// <summary>
        /// Acceptable values and tags are dropped in this stub, so values are never clamped or
        /// checked, unlike BepInEx.
        /// </summary>
        public ConfigDescription(string description, object acceptableValues = null, params object[] tags) => Description = description;
        public string Description { get; }
    }

    public abstract class ConfigEntryBase
    {
        protected ConfigEntryBase(ConfigFile file, string section, string key, object defaultValue, ConfigDescription description) =>
            (ConfigFile, Section, Key, DefaultValue, Description) = (file, section, key, defaultValue, description);

        public ConfigFile ConfigFile { get; }
        public string Section { get; }
        public string Key { get; }
        public object DefaultValue { get; }
        public ConfigDescription Description { get; }
        public abstract object BoxedValue { get; set; }

        /// <summary>Raised after the value changed.</summary>
        public event EventHandler SettingChanged;

        protected void OnSettingChanged()
        {
            ConfigFile.Save();
            SettingChanged?.Invoke(this, EventArgs.Empty);
        }

        internal string Text => BoxedValue is bool isOn ? (isOn ? "true" : "false") : Convert.ToString(BoxedValue, CultureInfo.InvariantCulture);
    }

    public sealed class ConfigEntry<T> : ConfigEntryBase
    {
        private T _value;

        internal ConfigEntry(ConfigFile file, string section, string key, T defaultValue, T value, ConfigDescription description)
            : base(file, section, key, defaultValue, description) => _value = value;

        public T Value
        {
            get => _value;
            set
            {
                if (EqualityComparer<T>.Default.Equals(_value, value)) return;
                _value = value;
                OnSettingChanged();
            }
        }

        public override object BoxedValue { get => Value; set => Value = (T)value; }
    }

    /// <summary>
    /// A plug-in's .cfg file: each Bind reads the entry's value from the file when it is there and
    /// can be read as the type, and the file is written back with every entry bound so far.
    /// </summary>
    public sealed class ConfigFile
    {
        private readonly Dictionary<(string Section, string Key), string> _saved = new();
        private readonly List<ConfigEntryBase> _entries = new();

        public ConfigFile(string configPath, bool saveOnInit)
        {
            ConfigFilePath = configPath;
            // This stub ignores saveOnInit, so a missing file is first written by Bind; BepInEx
            // writes it here when saveOnInit is true.
            if (!File.Exists(configPath)) return;
            string section = "";
            foreach (string raw in File.ReadAllLines(configPath))
            {
                string line = raw.Trim();
                if (line.StartsWith('[') && line.EndsWith(']')) section = line[1..^1];
                else if (!line.StartsWith('#') && line.IndexOf('=') is > 0 and var split)
                    _saved[(section, line[..split].Trim())] = line[(split + 1)..].Trim();
            }
        }

        public string ConfigFilePath { get; }

        /// <summary>
        /// A key that was never bound gives null in this stub, unlike BepInEx, which throws
        /// KeyNotFoundException.
        /// </summary>
        public ConfigEntryBase this[string section, string key] => _entries.Find(entry => entry.Section == section && entry.Key == key);

        public ConfigEntry<T> Bind<T>(string section, string key, T defaultValue, string description) =>
            Bind(section, key, defaultValue, new ConfigDescription(description));

        /// <summary>
        /// Binding the same section and key twice adds a second entry here, whereas BepInEx returns
        /// the entry already bound.
        /// </summary>
        public ConfigEntry<T> Bind<T>(string section, string key, T defaultValue, ConfigDescription configDescription)
        {
            T value = defaultValue;
            if (_saved.TryGetValue((section, key), out string text))
            {
                try { value = (T)TypeDescriptor.GetConverter(typeof(T)).ConvertFromInvariantString(text)!; }
                catch (Exception) { } // a value that can't be read as the type keeps the default
            }
            var entry = new ConfigEntry<T>(this, section, key, defaultValue, value, configDescription);
            _entries.Add(entry);
            Save();
            return entry;
        }

        /// <summary>
        /// This stub writes only bound entries; BepInEx also writes back values read from the file
        /// that nothing has bound.
        /// </summary>
        public void Save()
        {
            var file = new StringBuilder();
            foreach (var section in _entries.GroupBy(entry => entry.Section))
            {
                file.Append('[').Append(section.Key).AppendLine("]").AppendLine();
                foreach (ConfigEntryBase entry in section)
                {
                    foreach (string line in entry.Description.Description.Split('\n'))
                        file.Append("## ").AppendLine(line);
                    file.Append("# Setting type: ").AppendLine(entry.DefaultValue.GetType().Name);
                    file.Append("# Default value: ").AppendLine(Convert.ToString(entry.DefaultValue, CultureInfo.InvariantCulture));
                    file.Append(entry.Key).Append(" = ").AppendLine(entry.Text).AppendLine();
                }
            }
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigFilePath)!);
            File.WriteAllText(ConfigFilePath, file.ToString());
        }
    }
}

namespace BepInEx.Unity.IL2CPP
{
    /// <summary>What the chainloader gives a plug-in: its config file, named by its GUID, and its log source.</summary>
    public abstract class BasePlugin
    {
        protected BasePlugin()
        {
            var plugin = GetType().GetCustomAttribute<BepInPlugin>()!;
            Config = new Configuration.ConfigFile(Path.Combine(Paths.ConfigPath, plugin.GUID + ".cfg"), true);
            Log = Logging.Logger.CreateLogSource(plugin.Name);
        }

        public Configuration.ConfigFile Config { get; }
        public Logging.ManualLogSource Log { get; }

        public abstract void Load();
    }

    public sealed class IL2CPPChainloader
    {
        public static IL2CPPChainloader Instance { get; } = new();
        public Dictionary<string, PluginInfo> Plugins { get; } = new();
    }
}
