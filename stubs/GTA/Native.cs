// Stand-in for the game's native calls: only the natives that the project's scripts call, acting
// on the stand-in world. Messages, sounds, effects and bullets become lines for the host to print.
using System;
using System.Globalization;

namespace GTA.Native
{
    /// <summary>A value that a native writes back.</summary>
    public class Pointer
    {
        public Pointer(Type type) { Value = Activator.CreateInstance(type); }
        public object Value { get; private set; }
        public void SetValue(object value) { Value = value; }
    }

    public static class Function
    {
        public static void Call(string name, params object[] args) { Run(name, args); }

        public static T Call<T>(string name, params object[] args) { return (T)Run(name, args); }

        private static Vector3 At(object[] args, int first)
        {
            return new Vector3(Convert.ToSingle(args[first]), Convert.ToSingle(args[first + 1]), Convert.ToSingle(args[first + 2]));
        }

        private static object Run(string name, object[] args)
        {
            switch (name.ToUpperInvariant())
            {
                case "DETACH_OBJECT":
                case "DETACH_CAR":
                    ((Entity)args[0]).Detach();
                    return null;
                case "ATTACH_OBJECT_TO_OBJECT":
                case "ATTACH_CAR_TO_OBJECT":
                case "ATTACH_PED_TO_OBJECT":
                    ((Entity)args[0]).Attach((Entity)args[1], null, At(args, 3));
                    return null;
                case "SET_CAR_COLLISION":
                case "SET_CHAR_COLLISION":
                    ((Entity)args[0]).Collision = Convert.ToBoolean(args[1]);
                    return null;
                case "GET_PED_OBJECT_IS_ATTACHED_TO":
                    return ((Entity)args[0]).AttachedTo as Ped;
                case "GET_DAMAGE_TO_PED_BODY_PART":
                    int damage;
                    ((Ped)args[0]).BodyPartDamage.TryGetValue(Convert.ToInt32(args[1]), out damage);
                    return damage;
                case "SET_CHAR_ALL_ANIMS_SPEED":
                    ((Ped)args[0]).AnimationSpeed = Convert.ToSingle(args[1]);
                    return null;
                case "REQUEST_ANIMS":
                    Engine.Lines.Add("anims requested: " + args[0]);
                    return null;
                case "IS_USING_CONTROLLER":
                    return Engine.PadInUse;
                case "IS_BUTTON_PRESSED":
                    return Engine.PadInUse && Engine.PadButtons.Contains(Convert.ToInt32(args[1]));
                case "GET_POSITION_OF_ANALOGUE_STICKS":
                    for (int i = 0; i < 4; i++) ((Pointer)args[i + 1]).SetValue(Engine.Sticks[i]);
                    return null;
                case "PRINT_STRING_WITH_LITERAL_STRING_NOW":
                    Engine.Lines.Add("message: " + args[1]);
                    return null;
                case "PLAY_SOUND_FRONTEND":
                    Engine.Lines.Add("sound: " + args[1]);
                    return null;
                case "TRIGGER_PTFX":
                    Engine.Lines.Add("effect: " + args[0] + " at " + At(args, 1));
                    return null;
                case "TRIGGER_PTFX_ON_OBJ":
                    Engine.Lines.Add("effect: " + args[0] + " on " + ((Entity)args[1]).Model + " at " + ((Entity)args[1]).Position);
                    return null;
                case "FIRE_SINGLE_BULLET":
                    Engine.Lines.Add(string.Format(CultureInfo.InvariantCulture, "bullet: {0} to {1}, power {2}", At(args, 0), At(args, 3), args[6]));
                    return null;
                // Only the natives in the cases above exist here; any other name throws, whereas
                // the game's Function.Call passes any native name on to the game.
                default:
                    throw new NotSupportedException("native " + name + " is not in this stand-in");
            }
        }
    }
}
