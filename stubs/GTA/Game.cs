// Stand-in for the game's script hook: Game, its console, the camera, Helper, and the drawing
// calls, which are recorded for the host to print. Only what the project's scripts call.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;

namespace GTA
{
    public enum GameEpisode { GTAIV, TLAD, TBOGT }

    public enum GameKey { Aim }

    public class GameConsole
    {
        public void Print(string text) { Engine.Lines.Add("console: " + text); }
    }

    public class Camera
    {
        public Camera() { Direction = new Vector3(0, 1, 0); }
        public Vector3 Direction { get; private set; }
    }

    public static class Game
    {
        private static readonly GameConsole console = new GameConsole();
        private static readonly Camera camera = new Camera();

        public static Size Resolution { get { return new Size(1920, 1080); } }
        public static GameEpisode CurrentEpisode { get; set; }
        public static GameConsole Console { get { return console; } }
        public static float TimeScale { get; set; }
        public static float FPS { get { return 25; } }
        public static Camera CurrentCamera { get { return camera; } }
        public static bool isGameKeyPressed(GameKey key) { return key == GameKey.Aim && Engine.Aiming; }
        public static bool isKeyPressed(Keys key) { return Engine.KeysHeld.Contains(key); }
    }

    public static class Helper
    {
        public static float DegreeToRadian(float degree) { return (float)(degree * Math.PI / 180); }

        /// <summary>The key of that name, or the default for a name that is empty or no key's.</summary>
        public static Keys StringToKey(string name, Keys defaultKey)
        {
            Keys key;
            return Enum.TryParse(name, true, out key) ? key : defaultKey;
        }

        /// <summary>Heading in degrees: 0 faces +Y, 90 faces -X.</summary>
        public static float DirectionToHeading(Vector3 direction)
        {
            return (float)(Math.Atan2(-direction.X, direction.Y) * 180 / Math.PI);
        }

        public static Vector3 HeadingToDirection(float heading)
        {
            double h = heading * Math.PI / 180;
            return new Vector3((float)-Math.Sin(h), (float)Math.Cos(h), 0);
        }

        /// <summary>Pitch, roll and heading in degrees.</summary>
        public static Vector3 DirectionToRotation(Vector3 direction, float roll)
        {
            double flat = Math.Sqrt(direction.X * direction.X + direction.Y * direction.Y);
            return new Vector3((float)(Math.Atan2(direction.Z, flat) * 180 / Math.PI), roll, DirectionToHeading(direction));
        }
    }

    /// <summary>An image for sprites. Bytes that are not a PNG, JPEG, BMP or DDS image are refused.</summary>
    public class Texture
    {
        private static readonly byte[][] signatures =
        {
            new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, new byte[] { 0xFF, 0xD8 },
            new byte[] { (byte)'B', (byte)'M' }, new byte[] { (byte)'D', (byte)'D', (byte)'S', (byte)' ' }
        };

        public Texture(byte[] data)
        {
            if (!signatures.Any(s => data.Length > s.Length && data.Take(s.Length).SequenceEqual(s)))
                throw new ArgumentException("not an image");
            Data = data;
        }

        public byte[] Data { get; private set; }
    }

    /// <summary>One frame's drawing; each call is recorded as a line in Calls.</summary>
    public class Graphics
    {
        public readonly List<string> Calls = new List<string>();

        private void Record(string format, params object[] args)
        {
            Calls.Add(string.Format(CultureInfo.InvariantCulture, format, args));
        }

        public void DrawRectangle(float x, float y, float width, float height, Color color)
        {
            Record("rect ({0:0.#}, {1:0.#}) {2:0.#}x{3:0.#} {4}", x, y, width, height, color.Name);
        }

        public void DrawText(string text, float x, float y, Color color)
        {
            Record("text \"{0}\" at ({1:0.#}, {2:0.#}) {3}", text, x, y, color.Name);
        }

        public void DrawLine(float x1, float y1, float x2, float y2, float width, Color color)
        {
            Record("line ({0:0.#}, {1:0.#})-({2:0.#}, {3:0.#}) width {4} {5}", x1, y1, x2, y2, width, color.Name);
        }

        public void DrawSprite(Texture texture, float x, float y, float width, float height, float rotation)
        {
            if (texture == null) throw new ArgumentNullException("texture");
            Record("sprite {0}-byte image at ({1:0.#}, {2:0.#}) {3:0.#}x{4:0.#}", texture.Data.Length, x, y, width, height);
        }
    }
}
