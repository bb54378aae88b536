// Stands in for the plug-in loader (BepInEx): the plug-in attributes, the base class the loader
// creates and calls Load on, a config file of sections and keys, and a log source.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using BepInEx.Configuration;
using BepInEx.Logging;

namespace BepInEx
{
    [AttributeUsage(AttributeTargets.Class)]
    public class BepInPlugin : Attribute
    {
        public BepInPlugin(string guid, string name, string version) { GUID = guid; Name = name; Version = version; }
        public string GUID { get; }
        public string Name { get; }
        public string Version { get; }
    }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public class BepInDependency : Attribute
    {
        public enum DependencyFlags { HardDependency = 1, SoftDependency = 2 }
        public BepInDependency(string guid, DependencyFlags flags) { DependencyGUID = guid; Flags = flags; }
        public string DependencyGUID { get; }
        public DependencyFlags Flags { get; }
    }
}

namespace BepInEx.Unity.IL2CPP
{
    /// <summary>What the loader creates: its log is named after the plug-in, its config file is GUID.cfg in the working folder.</summary>
    public abstract class BasePlugin
    {
        protected BasePlugin()
        {
            var info = GetType().GetCustomAttribute<BepInPlugin>();
            Log = new ManualLogSource(info?.Name ?? GetType().Name);
            // The config file is written to the working folder here, while BepInEx puts GUID.cfg
            // under its own config folder.
            Config = new ConfigFile(Path.Combine(Environment.CurrentDirectory, (info?.GUID ?? GetType().Name) + ".cfg"), true);
        }

        public ManualLogSource Log { get; }
        public ConfigFile Config { get; }

        public abstract void Load();
    }
}

namespace BepInEx.Logging
{
    /// <summary>
    /// These are three plain levels counting from zero, while BepInEx's LogLevel is a flags enum
    /// with more levels, such as Fatal, Message and Debug.
    /// </summary>
    public enum LogLevel { Error, Warning, Info }

    public class ManualLogSource
    {
        public ManualLogSource(string sourceName) { SourceName = sourceName; }
        public string SourceName { get; }

        public void LogInfo(object data) => Log(LogLevel.Info, data);
        public void LogWarning(object data) => Log(LogLevel.Warning, data);
        public void LogError(object data) => Log(LogLevel.Error, data);

        /// <summary>
        /// Messages print straight to the console here, while BepInEx's log source raises an event
        /// for its registered listeners to write out.
        /// </summary>
        private void Log(LogLevel level, object data) => Console.WriteLine($"[{level,-7}:{SourceName}] {data}");
    }
}

namespace BepInEx.Core.Logging.Interpolation
{
    /// <summary>The loader's interpolated log messages; here an interpolated string is a plain string.</summary>
    public static class LogInterpolation
    {
    }
}

namespace BepInEx.Configuration
{
    /// <summary>
    /// "[Section]" headers and "Key = Value" lines. Values read from the file win over the defaults;
    /// every bound setting is written back with its description and default.
    /// </summary>
    public class ConfigFile
    {
        private readonly List<(string Section, string Key)> _order = new();
        private readonly Dictionary<(string, string), string> _values = new();
        private readonly Dictionary<(string, string), string> _notes = new();

        public ConfigFile(string configPath, bool saveOnInit)
        {
            ConfigFilePath = configPath;
            if (File.Exists(configPath))
            {
                string section = "";
                foreach (var raw in File.ReadAllLines(configPath))
                {
                    var line = raw.Trim();
                    if (line.StartsWith("[") && line.EndsWith("]")) section = line[1..^1];
                    else if (!line.StartsWith("#") && line.IndexOf('=') is > 0 and var eq)
                        Put(section, line[..eq].Trim(), line[(eq + 1)..].Trim());
                }
            }
            if (saveOnInit) Save();
        }

        public string ConfigFilePath { get; }

        public ConfigEntry<T> Bind<T>(string section, string key, T defaultValue, string description)
        {
            var value = defaultValue;
            if (_values.TryGetValue((section, key), out var text))
            {
                try { value = (T)(typeof(T).IsEnum ? Enum.Parse(typeof(T), text, true) : Convert.ChangeType(text, typeof(T))); }
                catch (Exception e) when (e is FormatException or ArgumentException or InvalidCastException or OverflowException) { }
            }
            _notes[(section, key)] = $"## {description}\n# Setting type: {typeof(T).Name}\n# Default value: {defaultValue}";
            // A second Bind of the same section and key makes a new entry here, while BepInEx
            // returns the entry already bound.
            var entry = new ConfigEntry<T>(this, section, key, value);
            // ToString writes the value in the current culture, unlike BepInEx's converter, which
            // writes invariant text.
            Put(section, key, value.ToString());
            Save();
            return entry;
        }

        internal void Put(string section, string key, string value)
        {
            if (!_values.ContainsKey((section, key))) _order.Add((section, key));
            _values[(section, key)] = value;
        }

        internal void Save()
        {
            var lines = new List<string>();
            foreach (var group in _order.GroupBy(k => k.Section))
            {
                lines.Add($"[{group.Key}]");
                lines.Add("");
                foreach (var k in group)
                {
                    if (_notes.TryGetValue(k, out var note)) lines.Add(note);
                    lines.Add($"{k.Key} = {_values[k]}");
                    lines.Add("");
                }
            }
            File.WriteAllLines(ConfigFilePath, lines);
        }
    }

    public class ConfigEntry<T>
    {
        private readonly ConfigFile _file;
        private readonly string _section, _key;
        private T _value;

        internal ConfigEntry(ConfigFile file, string section, string key, T value)
        {
            _file = file; _section = section; _key = key; _value = value;
        }

        /// <summary>Setting it writes the file, as the loader does.</summary>
        public T Value
        {
            get => _value;
            set { _value = value; _file.Put(_section, _key, value.ToString()); _file.Save(); }
        }
    }
}
