/*
 * Reads gamepad input through native game calls: the button fields hold the numbers passed to
 * IS_BUTTON_PRESSED, and four int pointers receive stick positions from
 * GET_POSITION_OF_ANALOGUE_STICKS. Every query checks IS_USING_CONTROLLER first; without a
 * controller isButtonDown returns false and the stick pointers keep their last values.
 * PacketNumber counts button queries and gates stick updates.
 */
using System;
using GTA.Native;

public class XControls
{
    /// <summary>
    /// The native call fills these pointers in place; they read zero until the first update.
    /// </summary>
    public Pointer leftStick_x;

    public Pointer leftStick_y;

    public Pointer rightStick_x;

    public Pointer rightStick_y;

    public short BUTTON_BACK;

    public short BUTTON_START;

    public short BUTTON_X;

    public short BUTTON_Y;

    public short BUTTON_A;

    public short BUTTON_B;

    public short BUTTON_DPAD_UP;

    public short BUTTON_DPAD_DOWN;

    public short BUTTON_DPAD_LEFT;

    public short BUTTON_DPAD_RIGHT;

    public short BUTTON_TRIGGER_LEFT;

    public short BUTTON_TRIGGER_RIGHT;

    public short BUTTON_BUMPER_LEFT;

    public short BUTTON_BUMPER_RIGHT;

    public short BUTTON_STICK_LEFT;

    public short BUTTON_STICK_RIGHT;

    public int PacketNumber;

    public XControls()
    {
        BUTTON_BACK = 13;
        BUTTON_START = 12;
        BUTTON_X = 14;
        BUTTON_Y = 15;
        BUTTON_A = 16;
        BUTTON_B = 17;
        BUTTON_DPAD_UP = 8;
        BUTTON_DPAD_DOWN = 9;
        BUTTON_DPAD_LEFT = 10;
        BUTTON_DPAD_RIGHT = 11;
        BUTTON_TRIGGER_LEFT = 5;
        BUTTON_TRIGGER_RIGHT = 7;
        BUTTON_BUMPER_LEFT = 4;
        BUTTON_BUMPER_RIGHT = 6;
        BUTTON_STICK_LEFT = 18;
        BUTTON_STICK_RIGHT = 19;
        PacketNumber = 0;
        leftStick_x = new Pointer(typeof(int));
        leftStick_y = new Pointer(typeof(int));
        rightStick_x = new Pointer(typeof(int));
        rightStick_y = new Pointer(typeof(int));
        leftStick_x.SetValue(0);
        leftStick_y.SetValue(0);
        rightStick_x.SetValue(0);
        rightStick_y.SetValue(0);
        // Ending at 1 lets stick updates run at once, since UpdateAnalogueSticksData needs
        // PacketNumber above zero.
        PacketNumber = 1;
    }

    public Boolean usingController()
    {
        return Function.Call<Boolean>("IS_USING_CONTROLLER");
    }

    public void UpdateAnalogueSticksData(short control_number = 0)
    {
        if (usingController() && PacketNumber > 0)
        {
            Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", (int)control_number, leftStick_x, leftStick_y, rightStick_x, rightStick_y);
        }
    }

    public Boolean isButtonDown(short button, short control_number = 0)
    {
        if (usingController())
        {
            // Wraps from 10000 to 0; after a wrap, stick updates are skipped until the next button
            // query raises it to 1.
            PacketNumber = checked(PacketNumber + 1);
            if (PacketNumber > 9999)
            {
                PacketNumber = 0;
            }
            return Function.Call<Boolean>("IS_BUTTON_PRESSED", (int)control_number, (int)button);
        }
        return false;
    }
}
