/*
 * Drives the mods menu through Play, which starts a host session and returns what a list of typed
 * commands printed, so each test checks the drawn frame as text. Key, console and pad commands act
 * on the menu, "wait" lets the scripts run, and "frame" prints the texts, lines and sprites drawn;
 * an empty string means nothing was drawn. Every test starts its own Play, which first deletes the
 * scripts folder's ini files, and tests run one at a time.
 */
using System;
using System.Linq;
using GTA;
using Xunit;

namespace ScriptsMenu.Tests
{
    public class ModsMenuTests
    {
        /// <summary>
        /// Id that other scripts pass to SendScriptCommand to reach the menu.
        /// </summary>
        private const string MenuGuid = "54934b85-ffff-ffff-ffff-1051db2f6b29";

        /// <summary>
        /// Empty Script used only as the sender of a command to the menu.
        /// </summary>
        private class OtherScript : Script
        {
        }

        [Fact]
        public void InsertShowsControlsListedMenusNewsLastLineAndSpriteThenHides()
        {
            Play game = new Play();

            string[] frame = game.Run("key Insert", "wait 10", "frame").Split('\n');

            // Keeps white text lines in draw order and takes the quoted part, so a line like text
            // "Controls:" at (...) White becomes Controls:.
            string[] texts = frame.Where(l => l.StartsWith("text") && l.EndsWith("White")).Select(l => l.Split('"')[1]).ToArray();
            Assert.Equal(new[] { "PelriRia mods menu", "Controls:", " Up/Down: Navigate", " Enter or Space: Choose/Confirm",
                " Esc or Backspace: Cancel", "Dual wielding mod", "Modding news, updates and W.I.P." }, texts);
            // The highlight under the first listed menu at y 238 shows it is selected when the
            // menu opens.
            Assert.Contains("line (20, 238)-(200, 238) width 3 White", frame[frame.Length - 3]);
            Assert.Contains("sprite 96-byte image at (475, 110) 200x200", frame[frame.Length - 2]);
            // A second Insert hides the menu, so the next frame is empty.
            Assert.Equal("", game.Run("key Insert", "wait 10", "frame"));
        }

        [Fact]
        public void TheHotkeyAndConsoleCommandComeFromTheSettings()
        {
            Play game = new Play("[general]\nshow_menu=F7\nconsole_command=mods\n");

            // Once the ini sets a new hotkey and command, Insert and jmenu no longer open the
            // menu.
            Assert.Equal("", game.Run("key Insert", "console jmenu", "wait 10", "frame"));
            Assert.Contains("PelriRia mods menu", game.Run("key F7", "wait 10", "frame"));
            // The console command also hides the menu, and matching ignores case.
            Assert.Equal("", game.Run("console MODS", "wait 10", "frame"));
        }

        [Fact]
        public void AnAddedMenuWithoutItsImageIsListedWithoutSprite()
        {
            Play game = new Play();
            // Adds an entry with a new id, a title and an image path that does not exist.
            new OtherScript().SendScriptCommand(MenuGuid, "add", Guid.NewGuid().ToString(), "Other mod", "missing.png");

            // The first wait lets the add be handled; Down then selects the new entry, placed 30
            // above the news entry.
            string frame = game.Run("wait 10", "console jmenu", "key Down", "wait 10", "frame");

            Assert.Contains("text \"Other mod\" at (20, 240) White", frame);
            Assert.Contains("text \"Modding news, updates and W.I.P.\" at (20, 270) White", frame);
            Assert.DoesNotContain("sprite", frame);
        }

        [Fact]
        public void UpAndDownWrapAndEnterOpensTheChosenMenu()
        {
            Play game = new Play();

            // Up from the first entry wraps to the news entry at y 268, and Down wraps back to
            // 238.
            Assert.Contains("line (20, 268)", game.Run("key Insert", "key Up", "wait 10", "frame"));
            Assert.Contains("line (20, 238)", game.Run("key Down", "wait 10", "frame"));

            // Return opens the dual wielding menu, which draws in place of the list.
            string frame = game.Run("key Return", "wait 10", "frame");
            Assert.Contains("text \"Gun setup\"", frame);
            Assert.DoesNotContain("PelriRia mods menu", frame);
        }

        [Theory]
        [InlineData("Escape")]
        [InlineData("Back")]
        public void EscOrBackspaceHidesTheMenu(string key)
        {
            Play game = new Play();

            Assert.Equal("", game.Run("key Insert", "key " + key, "wait 10", "frame"));
        }

        [Fact]
        public void NavigatingBlocksControlUntilTheKeysAndPadAreLetGo()
        {
            Play game = new Play();
            game.Run("key Insert", "pad 9", "key Down", "wait 100");
            Assert.False(Engine.Player.CanControlCharacter);

            // Control stays blocked after everything is let go: still off after 40, back by 50.
            game.Run("pad off", "wait 40");
            Assert.False(Engine.Player.CanControlCharacter);
            game.Run("wait 10");
            Assert.True(Engine.Player.CanControlCharacter);
        }

        [Fact]
        public void NewsAsksFirstThenOpensTheBrowserWithAMessage()
        {
            Play game = new Play();
            string frame = game.Run("key Insert", "key Up", "key Return", "wait 10", "frame");
            // Choosing news asks for confirmation first, and the prompt has no sprite.
            Assert.Contains("This action will minimize the game and open the web browser. Proceed?", frame);
            Assert.DoesNotContain("sprite", frame);

            Assert.Contains("Modding news, updates and W.I.P.", game.Run("key Down", "key Up", "wait 10", "frame"));

            // Confirming prints the message and closes the menu.
            Assert.Contains("message: Opening web browser...", game.Run("key Return", "key Return"));
            Assert.Equal("", game.Run("wait 10", "frame"));
        }

        [Fact]
        public void XControlsReadsThePadThroughTheControllerNatives()
        {
            Play game = new Play();
            XControls pad = new XControls();
            // With no pad input yet, no controller is in use and no button is down.
            Assert.False(pad.usingController() || pad.isButtonDown(pad.BUTTON_A));

            game.Run("pad 16 8");
            // Sticks are set in Engine directly and are only read by UpdateAnalogueSticksData.
            Engine.Sticks[0] = 10;
            Engine.Sticks[3] = -40;
            pad.UpdateAnalogueSticksData();

            Assert.True(pad.usingController() && pad.isButtonDown(pad.BUTTON_A) && pad.isButtonDown(pad.BUTTON_DPAD_UP));
            Assert.False(pad.isButtonDown(pad.BUTTON_B));
            // Indices 0 and 3 of Engine.Sticks show up as left x and right y; the other two stay
            // 0.
            Assert.Equal(new object[] { 10, 0, 0, -40 }, new[] { pad.leftStick_x, pad.leftStick_y, pad.rightStick_x, pad.rightStick_y }.Select(p => p.Value));
        }
    }
}
