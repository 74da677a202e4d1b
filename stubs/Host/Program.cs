// Stand-in for the game: a short console host that starts every GTA.Script of the two parts and
// plays the game's part from commands typed one per line. README.md lists the commands.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using GTA;

namespace Host
{
    public class Session
    {
        /// <summary>Each gun's model, the one createGunsCFG names, and its animation set.</summary>
        private static readonly Dictionary<Weapon, string> guns = new Dictionary<Weapon, string>
        {
            { Weapon.Handgun_Glock, "w_glock gun@handgun" }, { Weapon.Handgun_DesertEagle, "w_eagle gun@deagle" },
            { Weapon.SMG_Uzi, "w_uzi gun@uzi" }, { Weapon.SMG_MP5, "w_mp5 gun@mp5k" },
            { Weapon.Rifle_AK47, "w_ak47 gun@ak47" }, { Weapon.Rifle_M4, "w_m4 gun@ak47" },
            { Weapon.Shotgun_Baretta, "w_shotgun gun@baretta" }, { Weapon.Shotgun_Basic, "w_pumpshot gun@shotgun" },
            { Weapon.Episodic_7, "w_cz75 gun@cz75" }, { Weapon.Episodic_6, "w_sawnoff gun@sawnoff" },
            { Weapon.Episodic_13, "w_gold_uzi gun@gold_uzi" }, { Weapon.Episodic_2, "w_sweeper gun@shotgun" },
            { Weapon.Episodic_9, "w_44a gun@44a" }, { Weapon.Episodic_12, "w_p90 gun@p90" },
            { Weapon.Episodic_24, "w_deagle2 gun@deagle" }, { Weapon.Episodic_11, "w_aa12 gun@aa12" },
            { Weapon.Episodic_10, "w_aa12_exp gun@aa12" },
        };

        private readonly TextWriter output;
        private readonly Dictionary<Script, int> lastTick = new Dictionary<Script, int>();
        private GTA.Graphics frame = new GTA.Graphics();
        private GTA.Object held;
        private bool shoot;

        /// <summary>Starts a new game and creates every script of the two parts, as the script hook does.</summary>
        public Session(TextWriter output, GameEpisode episode)
        {
            this.output = output;
            Engine.Reset();
            Game.CurrentEpisode = episode;
            var types = new[] { typeof(DualGuns).Assembly, typeof(PelriRiaScriptsMenu).Assembly }
                .SelectMany(a => a.GetTypes()).Where(t => t.IsSubclassOf(typeof(Script)) && !t.IsAbstract);
            foreach (Type type in types)
            {
                int before = Engine.Scripts.Count;
                if (!Safely(type.Name, () => Activator.CreateInstance(type)))
                    Engine.Scripts.RemoveRange(before, Engine.Scripts.Count - before);
            }
            Flush();
        }

        private Ped Me { get { return Engine.Player.Character; } }

        public List<Ped> Peds { get { return Engine.Entities.OfType<Ped>().Where(p => p != Me).ToList(); } }

        private bool Safely(string scriptName, Action action)
        {
            try
            {
                action();
                return true;
            }
            catch (Exception e)
            {
                if (e is TargetInvocationException) e = e.InnerException;
                Flush();
                output.WriteLine(scriptName + ": " + e.GetType().Name + ": " + e.Message);
                return false;
            }
        }

        private void Each(Action<Script> action)
        {
            foreach (Script script in Engine.Scripts.ToList()) Safely(script.GetType().Name, () => action(script));
        }

        private void Flush()
        {
            foreach (string line in Engine.Lines) output.WriteLine(line);
            Engine.Lines.Clear();
        }

        /// <summary>10 ms of game: script commands are delivered, due scripts tick, and a frame is drawn.</summary>
        private void Step()
        {
            Engine.Clock += 10;
            foreach (var command in Script.TakeCommands()) Safely(command.Key.GetType().Name, command.Value);
            foreach (Ped p in Peds.Where(p => p.isInCombat).Concat(new[] { Me })) p.isShooting = shoot;
            foreach (Script script in Engine.Scripts.ToList())
            {
                int last;
                if (lastTick.TryGetValue(script, out last) && Engine.Clock - last < script.Interval) continue;
                lastTick[script] = Engine.Clock;
                Safely(script.GetType().Name, script.RaiseTick);
            }
            foreach (Ped p in Engine.Entities.OfType<Ped>()) p.isShooting = false;
            shoot = false;
            frame = new GTA.Graphics();
            Each(s => s.RaisePerFrameDrawing(frame));
            Flush();
        }

        private Ped Nearest()
        {
            Ped nearest = Peds.Where(p => p.Health > 0).OrderBy(p => p.Position.DistanceTo(Me.Position)).FirstOrDefault();
            if (nearest == null) throw new InvalidOperationException("no living ped");
            return nearest;
        }

        private string Name(Entity e)
        {
            return e == Me ? "player" : e is Ped ? "ped " + (Peds.IndexOf((Ped)e) + 1) : e.Model.ToString();
        }

        private static T Parse<T>(string name) { return (T)Enum.Parse(typeof(T), name, true); }

        /// <summary>Runs one typed command and prints what happens.</summary>
        public void Run(string line)
        {
            string[] words = line.Trim().Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 0) return;
            string arg = words.Length > 1 ? words[1].Trim() : "";
            try
            {
                Command(words[0].ToLowerInvariant(), arg);
            }
            catch (Exception e)
            {
                output.WriteLine("error: " + e.Message);
            }
            Flush();
        }

        private void Command(string command, string arg)
        {
            switch (command)
            {
                case "key":
                    // The key counts as held only while the KeyDown handlers run and is released
                    // before KeyUp, so isKeyPressed never sees it during a Tick, whereas in the
                    // game a key stays held between its down and up events.
                    Keys key = Parse<Keys>(arg);
                    Engine.KeysHeld.Add(key);
                    Each(s => s.RaiseKeyDown(key));
                    Engine.KeysHeld.Remove(key);
                    Each(s => s.RaiseKeyUp(key));
                    break;
                case "console":
                    Each(s => s.RaiseConsoleCommand(arg));
                    break;
                case "wait":
                    for (int ms = int.Parse(arg); ms > 0; ms -= 10) Step();
                    break;
                case "frame":
                    foreach (string call in frame.Calls) output.WriteLine(call);
                    break;
                case "weapon":
                    Weapon weapon = Parse<Weapon>(arg);
                    string[] gun = guns[weapon].Split(' ');
                    if (Me.Weapons[weapon].Ammo == 0) Me.Weapons[weapon].Ammo = 100;
                    Me.Weapons.Select(weapon);
                    held?.Delete();
                    held = World.CreateObject(gun[0], Me.Position);
                    held.AttachToPed(Me, Bone.Right_Hand, Vector3.Zero, Vector3.Zero);
                    Me.Animation.Play(new AnimationSet(gun[1]), "unholster", 1, AnimationFlags.None);
                    break;
                case "holster":
                    Me.Animation.Play(new AnimationSet(guns[Me.Weapons.Current].Split(' ')[1]), "holster", 1, AnimationFlags.None);
                    Me.Weapons.Select(Weapon.Unarmed);
                    held?.Delete();
                    held = null;
                    break;
                case "shoot":
                    shoot = true;
                    break;
                case "aim":
                    Engine.Aiming = arg == "on";
                    break;
                case "ped":
                    Ped ped = World.CreatePed("ped", Me.Position.Around(3));
                    Weapon pedWeapon = Parse<Weapon>(arg);
                    ped.Weapons[pedWeapon].Ammo = 100;
                    ped.Weapons.Select(pedWeapon);
                    ped.isInCombat = ped.isOnScreen = true;
                    output.WriteLine(Name(ped) + " appears at " + ped.Position);
                    break;
                case "kill":
                    Ped dead = Nearest();
                    dead.Health = 0;
                    output.WriteLine(Name(dead) + " dies");
                    break;
                case "headshot":
                    Ped hit = Nearest();
                    hit.BodyPartDamage[0] = 100;
                    hit.Health = Math.Max(0, hit.Health - 100);
                    output.WriteLine(Name(hit) + " takes a headshot");
                    break;
                case "goto":
                    float[] xyz = arg.Split(' ').Select(w => float.Parse(w, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
                    Me.Position = new Vector3(xyz[0], xyz[1], xyz[2]);
                    break;
                case "health":
                    Me.Health = int.Parse(arg);
                    break;
                case "pad":
                    Engine.PadInUse = arg != "off";
                    Engine.PadButtons.Clear();
                    if (Engine.PadInUse) Engine.PadButtons.UnionWith(arg.Split(' ').Select(int.Parse));
                    break;
                case "status":
                    Status();
                    break;
                default:
                    throw new ArgumentException("unknown command " + command);
            }
        }

        private void Status()
        {
            PedWeapon current = Me.Weapons.Current;
            output.WriteLine("player at {0}, health {1}, {2} with {3} rounds, can control {4}, anims speed {5}",
                Me.Position, Me.Health, current.Type, current.Ammo, Engine.Player.CanControlCharacter, Me.AnimationSpeed);
            output.WriteLine("time scale " + Game.TimeScale);
            foreach (Ped p in Peds)
                output.WriteLine("{0}: {1}, health {2}, at {3}", Name(p), p.Weapons.Current.Type, p.Health, p.Position);
            foreach (GTA.Object o in Engine.Entities.OfType<GTA.Object>())
                output.WriteLine("object {0} at {1}, visible {2}{3}", o.Model, o.Position, o.Visible,
                    o.AttachedTo == null ? "" : ", attached to " + Name(o.AttachedTo) + (o.AttachedBone == null ? "" : " at " + o.AttachedBone));
        }
    }

    public static class Program
    {
        public static void Main(string[] args)
        {
            GameEpisode episode = GameEpisode.GTAIV;
            if (args.Length == 2 && args[0] == "--episode") episode = (GameEpisode)Enum.Parse(typeof(GameEpisode), args[1], true);
            Session session = new Session(Console.Out, episode);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                if (Console.IsInputRedirected && line.Trim() != "") Console.WriteLine("> " + line);
                session.Run(line);
            }
        }
    }
}
