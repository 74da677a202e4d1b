// Stand-in for the game itself: the state that the game keeps and that the host program drives.
// The scripts never call this class; the host program and the rest of this stand-in do.
using System.Collections.Generic;
using System.Windows.Forms;

namespace GTA
{
    public static class Engine
    {
        /// <summary>The game clock in milliseconds, moved on by Script.Wait and by the host's ticks.</summary>
        public static int Clock;
        public static readonly List<Script> Scripts = new List<Script>();
        public static readonly List<Entity> Entities = new List<Entity>();
        /// <summary>Console prints, messages, sounds, effects and bullets, for the host to print.</summary>
        public static readonly List<string> Lines = new List<string>();
        public static Player Player;
        public static readonly HashSet<Keys> KeysHeld = new HashSet<Keys>();
        public static bool Aiming;
        public static bool PadInUse;
        public static readonly HashSet<int> PadButtons = new HashSet<int>();
        /// <summary>Left stick X and Y, then right stick X and Y.</summary>
        public static readonly int[] Sticks = new int[4];

        /// <summary>Starts a new game: an empty world with the player at the origin.</summary>
        public static void Reset()
        {
            Clock = 0;
            Scripts.Clear();
            Entities.Clear();
            Lines.Clear();
            KeysHeld.Clear();
            Aiming = false;
            PadInUse = false;
            PadButtons.Clear();
            Sticks[0] = Sticks[1] = Sticks[2] = Sticks[3] = 0;
            Script.ClearCommands();
            Game.TimeScale = 1;
            Game.CurrentEpisode = GameEpisode.GTAIV;
            Player = new Player(World.CreatePed("player", Vector3.Zero));
        }
    }
}
