/*
 * Shows an on-screen menu of other scripts, which list themselves by sending this script the "add"
 * command with their GUID, name and preview image path. A hotkey from the settings (default
 * Insert) or a console command toggles the menu. keyDown moves the selection, and Enter sends
 * "menu" to the selected script's GUID and closes this menu. Each tick keeps the ad entry last in
 * the list and holds character control off while navigation input continues. Each frame draws the
 * list, a line under the selected entry and its preview sprite. menuIndex, confirmControl and the
 * ad entry's text are shared state, reset whenever the selection moves or the menu opens.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using GTA;
using GTA.Native;

public partial class PelriRiaScriptsMenu : Script
{
    /// <summary>
    /// One menu entry: the owning script's GUID, the shown name, the preview path and the loaded
    /// texture. bDrawTex starts true and is cleared when the image can't be loaded or drawn.
    /// </summary>
    private class TmenuItems
    {
        public string display_name;
        public Guid guid;
        public string sPreviewImg;
        public Boolean bDrawTex;
        public GTA.Texture tex;

        public TmenuItems()
        {
            bDrawTex = true;
        }
    }

    private Keys hkActivate;

    private string sConsoleCmd;

    private bool bMenuOn;

    /// <summary>
    /// Position in menu of the highlighted entry; it wraps at both ends when changed by the arrow
    /// keys.
    /// </summary>
    private short menuIndex;

    /// <summary>
    /// Countdown set to 50 on navigation input; while it is positive, character control stays off.
    /// </summary>
    private double timeAvoidCellPhone;

    /// <summary>
    /// Set to 1 after the first Enter on the ad entry, so a second Enter acts; reset to 0 when the
    /// selection moves or the menu opens or closes.
    /// </summary>
    private short confirmControl;

    private string sAdText;

    private TmenuItems tmpMenuItem;

    private TmenuItems AdMenu;

    private List<TmenuItems> menu;

    private XControls myXControl;

    public PelriRiaScriptsMenu()
    {
        KeyDown += new GTA.KeyEventHandler(keyDown);
        KeyUp += new GTA.KeyEventHandler(keyUp);
        Tick += new EventHandler(general_tick);
        ConsoleCommand += new ConsoleEventHandler(console_CMD);
        PerFrameDrawing += new GraphicsEventHandler(GraphicsEventHandler);
        bMenuOn = false;
        menuIndex = 0;
        timeAvoidCellPhone = 0.0;
        confirmControl = 0;
        sAdText = "Modding news, updates and W.I.P.";
        menu = new List<TmenuItems>();
        myXControl = new XControls();
        // Ticks run 10 ms apart, and the countdown drops by this much per tick.
        Interval = 10;
        Wait(100);
        GUID = new Guid("54934b85-ffff-ffff-ffff-1051db2f6b29");
        // Other scripts send "add" to this script's GUID to be listed.
        BindScriptCommand("add", addMenuItem);
        AdMenu = new TmenuItems();
        AdMenu.display_name = sAdText;
        AdMenu.sPreviewImg = ".\\scripts\\DALRIREX.png";
        loadPreview(AdMenu);
        AdMenu.guid = GUID;
        // settingsGetString writes any missing option's default, and Settings.Save then stores
        // those defaults on disk.
        hkActivate = Helper.StringToKey(settingsGetString("show_menu", "general", "Insert"), Keys.Insert);
        sConsoleCmd = settingsGetString("console_command", "general", "jmenu");
        Settings.Save();
    }

    /// <summary>
    /// Any failure while reading or decoding the image marks the entry as not drawable instead of
    /// throwing.
    /// </summary>
    private void loadPreview(TmenuItems item)
    {
        try
        {
            item.tex = new Texture(System.IO.File.ReadAllBytes(item.sPreviewImg));
            item.bDrawTex = true;
        }
        catch (Exception)
        {
            item.bDrawTex = false;
        }
    }

    /// <summary>
    /// Lists another script's menu. Its parameters are that script's GUID as text, the name to
    /// show and the path of its preview image.
    /// </summary>
    private void addMenuItem(Script sender, ObjectCollection parameters)
    {
        // The first three parameters must exist and the first must parse as a GUID, or this throws
        // before anything is listed; sending "add" twice lists a script twice.
        tmpMenuItem = new TmenuItems();
        tmpMenuItem.guid = new Guid(parameters[0].ToString());
        tmpMenuItem.display_name = parameters[1].ToString();
        tmpMenuItem.sPreviewImg = parameters[2].ToString();
        loadPreview(tmpMenuItem);
        menu.Add(tmpMenuItem);
    }

    private void msg(string smsg, int duracao)
    {
        Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, duracao, 1);
    }

    private void keyDown(object sender, GTA.KeyEventArgs e)
    {
        if (e.Key == hkActivate)
        {
            // Opening or closing both send "closemenu" to every listed script, including this one
            // once AdMenu is in the list.
            bMenuOn = !bMenuOn;
            if (bMenuOn)
            {
                AdMenu.display_name = sAdText;
                confirmControl = 0;
                menuIndex = 0;
                AdMenu.bDrawTex = true;
            }
            foreach (TmenuItems item in menu)
            {
                SendScriptCommand(item.guid, "closemenu");
                Wait(0);
            }
        }
        if (bMenuOn)
        {
            if (e.Key == Keys.Up)
            {
                // Up from the first entry wraps to the last: with 3 entries, 0 - 1 = -1 becomes 2.
                menuIndex = checked((short)(menuIndex - 1));
                if (menuIndex < 0)
                {
                    menuIndex = checked((short)(menu.Count - 1));
                }
                AdMenu.display_name = sAdText;
                confirmControl = 0;
                AdMenu.bDrawTex = true;
            }
            if (e.Key == Keys.Down)
            {
                menuIndex = checked((short)(menuIndex + 1));
                if (menuIndex > menu.Count - 1)
                {
                    menuIndex = 0;
                }
                AdMenu.display_name = sAdText;
                confirmControl = 0;
                AdMenu.bDrawTex = true;
            }
            // Arrow keys or d-pad restart the countdown, so with Interval 10 control returns five
            // unheld ticks after input stops.
            if (e.Key == Keys.Up || e.Key == Keys.Down
                        || myXControl.isButtonDown(myXControl.BUTTON_DPAD_DOWN)
                        || myXControl.isButtonDown(myXControl.BUTTON_DPAD_UP))
            {
                timeAvoidCellPhone = 50.0;
            }
            if (e.Key == Keys.Return)
            {
                // The ad entry needs two Enters: the first swaps its text for a prompt and hides
                // its preview, and the second closes the menu and opens the browser.
                if (ReferenceEquals(menu[menuIndex], AdMenu))
                {
                    if (confirmControl == 1)
                    {
                        bMenuOn = false;
                        msg("Opening web browser...", 3000);
                        System.Diagnostics.Process.Start("http://modding-news.example/");
                    }
                    else
                    {
                        confirmControl = 1;
                        AdMenu.display_name = "This action will minimize the game and open the web browser. Proceed?";
                        AdMenu.bDrawTex = false;
                    }
                }
                else
                {
                    confirmControl = 0;
                    // Any other entry is handed its own menu through "menu", and this one closes.
                    SendScriptCommand(menu[menuIndex].guid, "menu");
                    bMenuOn = false;
                }
            }
            if (e.Key == Keys.Escape || e.Key == Keys.Back)
            {
                bMenuOn = false;
                confirmControl = 0;
            }
        }
    }

    private void keyUp(object sender, GTA.KeyEventArgs e)
    {
    }

    private void general_tick(object sender, EventArgs e)
    {
        if (timeAvoidCellPhone > 0.0)
        {
            // The countdown only falls while no navigation key or d-pad button is held.
            if (!Game.isKeyPressed(Keys.Up)
                        && !Game.isKeyPressed(Keys.Down)
                        && !myXControl.isButtonDown(myXControl.BUTTON_DPAD_DOWN)
                        && !myXControl.isButtonDown(myXControl.BUTTON_DPAD_UP))
            {
                timeAvoidCellPhone -= Interval;
            }
            // This runs only while the countdown was positive at the start of the tick, so control
            // is given back once and then left alone.
            if (timeAvoidCellPhone <= 0.0)
            {
                Player.CanControlCharacter = true;
            }
            else
            {
                Player.CanControlCharacter = false;
            }
        }
        // Keeps AdMenu in the list exactly once and at the end: it is appended if absent, or moved
        // if scripts were added after it, so [Ad, A] becomes [A, Ad].
        short indexOfAdText = checked((short)menu.IndexOf(AdMenu));
        if (indexOfAdText < 0
                    || (menu.Count > 0 && indexOfAdText != menu.Count - 1))
        {
            if (indexOfAdText > -1)
            {
                menu.Remove(AdMenu);
            }
            menu.Add(AdMenu);
        }
    }

    private void console_CMD(object sender, ConsoleEventArgs e)
    {
        // The command is matched without regard to case.
        if (e.Command.ToLower() == sConsoleCmd.ToLower())
        {
            bMenuOn = !bMenuOn;
        }
    }

    /// <summary>
    /// A translucent box sits offset from the text, a red copy 2 px down and right gives a shadow,
    /// and the white text is drawn last on top.
    /// </summary>
    private void drawTextWithEffect(GraphicsEventArgs e, string text, double x, double y)
    {
        e.Graphics.DrawRectangle((float)(x + 195.0), (float)(y + 12.0), 400, 30, Color.FromArgb(100, 0, 0, 0));
        e.Graphics.DrawText(text, (float)(x + 2.0), (float)(y + 2.0), Color.Red);
        e.Graphics.DrawText(text, (float)x, (float)y, Color.White);
    }

    private void GraphicsEventHandler(object sender, GraphicsEventArgs e)
    {
        if (bMenuOn)
        {
            drawTextWithEffect(e, "PelriRia mods menu", 20.0, 20.0);
            drawTextWithEffect(e, "Controls:", 20.0, 70.0);
            drawTextWithEffect(e, " Up/Down: Navigate", 20.0, 100.0);
            drawTextWithEffect(e, " Enter or Space: Choose/Confirm", 20.0, 130.0);
            drawTextWithEffect(e, " Esc or Backspace: Cancel", 20.0, 160.0);
            // Entries are stacked 30 px apart from y = 210, and the underline sits at 238 + 30 ×
            // index, so index 2 has text at 270 and its line at 298.
            short lastIndex = checked((short)(menu.Count - 1));
            short i = 0;
            while (i <= lastIndex)
            {
                drawTextWithEffect(e, menu[i].display_name, 20.0, 210 + i * 30);
                i = checked((short)(i + 1));
            }
            // Out-of-range indexing, such as an empty menu, is swallowed here so drawing never
            // throws out of the frame handler.
            try
            {
                e.Graphics.DrawLine(20F, 238 + menuIndex * 30, 200F, 238 + menuIndex * 30, 2, Color.Red);
                e.Graphics.DrawLine(20F, 238 + menuIndex * 30, 200F, 238 + menuIndex * 30, 3, Color.White);
                if (menu[menuIndex].bDrawTex)
                {
                    try
                    {
                        e.Graphics.DrawSprite(menu[menuIndex].tex, 475F, 110F, 200F, 200F, 0F);
                    }
                    catch (Exception)
                    {
                        // A failed sprite draw disables this entry's preview; only AdMenu has its
                        // flag set again when the selection moves.
                        menu[menuIndex].bDrawTex = false;
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }

    private string settingsGetString(string sOption, string sCategory, string sDefault)
    {
        // The marker default shows that the key is missing; the default is then stored and read
        // back, so the result is always the stored value.
        if (Settings.GetValueString(sOption, sCategory, "-666.666.666") == "-666.666.666")
        {
            Settings.SetValue(sOption, sCategory, sDefault);
        }
        return Settings.GetValueString(sOption, sCategory, "");
    }
}
