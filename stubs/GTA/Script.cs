// Stand-in for the game's script hook: the Script base class, its events, script commands and
// settings files. Only what the project's scripts call, written from those calls.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace GTA
{
    /// <summary>
    /// Script commands sent from any script go into one static queue; the host's TakeCommands
    /// matches each to the registered script whose GUID equals the target and which has bound that
    /// name, returns the call for later running, drops the rest and empties the queue. Each Raise
    /// method fires its event only when a handler is attached. SettingsFile reads an ini once on
    /// creation: option lines before any bracketed header go to the empty category, names and
    /// categories ignore case, lines without a name before '=' are skipped, and Save writes back
    /// only non-empty categories.
    /// </summary>
    public delegate void KeyEventHandler(object sender, KeyEventArgs e);
    public delegate void ConsoleEventHandler(object sender, ConsoleEventArgs e);
    public delegate void GraphicsEventHandler(object sender, GraphicsEventArgs e);
    public delegate void ScriptCommandDelegate(Script sender, ObjectCollection Parameter);

    public class KeyEventArgs : EventArgs
    {
        public KeyEventArgs(Keys key) { Key = key; }
        public Keys Key { get; private set; }
    }

    public class ConsoleEventArgs : EventArgs
    {
        public ConsoleEventArgs(string command) { Command = command; }
        public string Command { get; private set; }
    }

    public class GraphicsEventArgs : EventArgs
    {
        public GraphicsEventArgs(Graphics graphics) { Graphics = graphics; }
        public Graphics Graphics { get; private set; }
    }

    /// <summary>The parameters of a script command.</summary>
    public class ObjectCollection
    {
        private readonly object[] items;
        public ObjectCollection(object[] items) { this.items = items; }
        public object this[int index] { get { return items[index]; } }
    }

    public class Script
    {
        private class Command
        {
            public Guid Target;
            public Script Sender;
            public string Name;
            public object[] Parameters;
        }

        private static readonly List<Command> queue = new List<Command>();
        private readonly Dictionary<string, ScriptCommandDelegate> bound = new Dictionary<string, ScriptCommandDelegate>();
        private SettingsFile settings;

        public event EventHandler Tick;
        public event KeyEventHandler KeyDown;
        public event KeyEventHandler KeyUp;
        public event ConsoleEventHandler ConsoleCommand;
        public event GraphicsEventHandler PerFrameDrawing;

        public Script()
        {
            Interval = 100;
            Engine.Scripts.Add(this);
        }

        public int Interval { get; set; }
        public Guid GUID { get; set; }
        public Player Player { get { return Engine.Player; } }

        /// <summary>The script's ini file, scripts/(class name).ini in the folder the game runs in.</summary>
        public SettingsFile Settings
        {
            get { return settings ?? (settings = new SettingsFile(Path.Combine("scripts", GetType().Name + ".ini"))); }
        }

        /// <summary>Lets the game run for ms milliseconds of game time.</summary>
        public static void Wait(int ms) { Engine.Clock += ms; }

        /// <summary>False for Nothing and for an entity no longer in the world, True for any other value.</summary>
        public static bool Exists(object value)
        {
            Entity entity = value as Entity;
            return value != null && (entity == null || Engine.Entities.Contains(entity));
        }

        public void BindScriptCommand(string command, ScriptCommandDelegate method) { bound[command] = method; }

        public void SendScriptCommand(Guid script, string command, params object[] parameters)
        {
            queue.Add(new Command { Target = script, Sender = this, Name = command, Parameters = parameters });
        }

        public void SendScriptCommand(string script, string command, params object[] parameters)
        {
            SendScriptCommand(new Guid(script), command, parameters);
        }

        // The host's side: commands are delivered before the ticks, and events are raised.

        /// <summary>
        /// Takes the queued commands: each that its target script has bound, as that script and the
        /// call that delivers it. The others are dropped.
        /// </summary>
        public static List<KeyValuePair<Script, Action>> TakeCommands()
        {
            var due = new List<KeyValuePair<Script, Action>>();
            foreach (Command c in queue)
            {
                Script target = Engine.Scripts.FirstOrDefault(s => s.GUID == c.Target);
                ScriptCommandDelegate method;
                if (target != null && target.bound.TryGetValue(c.Name, out method))
                    due.Add(new KeyValuePair<Script, Action>(target, () => method(c.Sender, new ObjectCollection(c.Parameters))));
            }
            queue.Clear();
            return due;
        }

        internal static void ClearCommands() { queue.Clear(); }

        public void RaiseTick() { Tick?.Invoke(this, EventArgs.Empty); }
        public void RaiseKeyDown(Keys key) { KeyDown?.Invoke(this, new KeyEventArgs(key)); }
        public void RaiseKeyUp(Keys key) { KeyUp?.Invoke(this, new KeyEventArgs(key)); }
        public void RaiseConsoleCommand(string command) { ConsoleCommand?.Invoke(this, new ConsoleEventArgs(command)); }
        public void RaisePerFrameDrawing(Graphics graphics) { PerFrameDrawing?.Invoke(this, new GraphicsEventArgs(graphics)); }
    }

    /// <summary>An ini file: [category] sections of option=value lines.</summary>
    public class SettingsFile
    {
        private readonly string path;
        private readonly Dictionary<string, Dictionary<string, string>> sections =
            new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        public SettingsFile(string path)
        {
            this.path = path;
            if (!File.Exists(path)) return;
            Dictionary<string, string> section = Section("");
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                int eq = line.IndexOf('=');
                if (line.StartsWith("[") && line.EndsWith("]"))
                    section = Section(line.Substring(1, line.Length - 2));
                else if (eq > 0)
                    section[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
        }

        private Dictionary<string, string> Section(string category)
        {
            Dictionary<string, string> section;
            if (!sections.TryGetValue(category, out section))
                sections[category] = section = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            return section;
        }

        public string GetValueString(string option, string category, string defaultValue)
        {
            string value;
            return Section(category).TryGetValue(option, out value) ? value : defaultValue;
        }

        public void SetValue(string option, string category, string value) { Section(category)[option] = value; }

        public void Save()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllLines(path, sections.Where(s => s.Value.Count > 0)
                .SelectMany(s => new[] { "[" + s.Key + "]" }.Concat(s.Value.Select(v => v.Key + "=" + v.Value))));
        }
    }
}
