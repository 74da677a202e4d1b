using System.IO;
using GTA;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ScriptsMenu.Tests
{
    /// <summary>One game in the host program, started as the program starts it, with commands typed into it.</summary>
    public class Play
    {
        private readonly StringWriter output = new StringWriter();
        public readonly Host.Session Session;

        /// <summary>Starts from settings files that hold only the menu's ini.</summary>
        public Play(string ini = null)
        {
            foreach (string old in Directory.GetFiles("scripts", "*.ini")) File.Delete(old);
            if (ini != null) File.WriteAllText("scripts/PelriRiaScriptsMenu.ini", ini);
            Session = new Host.Session(output, GameEpisode.GTAIV);
            Run("wait 10");
        }

        /// <summary>Types the commands and returns what they printed.</summary>
        public string Run(params string[] commands)
        {
            foreach (string command in commands) Session.Run(command);
            string printed = output.ToString();
            output.GetStringBuilder().Clear();
            return printed;
        }
    }
}
