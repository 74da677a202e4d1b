// Stand-in for the game's world as the script hook shows it: entities, models, vectors, weapons
// and animations. Plain state, kept in Engine; only what the project's scripts call.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace GTA
{
    public struct Vector3
    {
        private static readonly Random random = new Random();
        public float X, Y, Z;

        public Vector3(float x, float y, float z) { X = x; Y = y; Z = z; }

        public static Vector3 Zero { get { return new Vector3(0, 0, 0); } }
        public static Vector3 WorldUp { get { return new Vector3(0, 0, 1); } }

        public static Vector3 operator +(Vector3 a, Vector3 b) { return new Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
        public static Vector3 operator -(Vector3 a, Vector3 b) { return new Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
        public static Vector3 operator *(Vector3 a, float f) { return new Vector3(a.X * f, a.Y * f, a.Z * f); }

        public float DistanceTo(Vector3 other)
        {
            Vector3 d = this - other;
            return (float)Math.Sqrt(d.X * d.X + d.Y * d.Y + d.Z * d.Z);
        }

        /// <summary>A point at the given distance from this one, in a random direction on the ground plane.</summary>
        public Vector3 Around(float distance)
        {
            double angle = random.NextDouble() * 2 * Math.PI;
            return this + new Vector3((float)Math.Cos(angle), (float)Math.Sin(angle), 0) * distance;
        }

        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z);
        }
    }

    public struct Model
    {
        private readonly string name;

        /// <summary>The model's hash is the one-at-a-time hash of its lower-case name; an empty name gives 0.</summary>
        public Model(string name)
        {
            this.name = name;
            uint h = 0;
            foreach (char c in name.ToLowerInvariant())
            {
                h += c;
                h += h << 10;
                h ^= h >> 6;
            }
            h += h << 3;
            h ^= h >> 11;
            h += h << 15;
            Hash = unchecked((int)h);
        }

        public int Hash { get; private set; }

        public static implicit operator Model(string name) { return new Model(name); }
        public static bool operator ==(Model a, Model b) { return a.Hash == b.Hash; }
        public static bool operator !=(Model a, Model b) { return a.Hash != b.Hash; }
        public override bool Equals(object obj) { return obj is Model && (Model)obj == this; }
        public override int GetHashCode() { return Hash; }
        public override string ToString() { return name ?? ""; }
    }

    public enum Bone { Left_Hand, Right_Hand }

    /// <summary>What objects, vehicles and peds share: position, visibility and attachment.</summary>
    public abstract class Entity
    {
        private Vector3 position;

        public Model Model { get; internal set; }
        public bool Visible = true;
        public bool Collision = true;
        public bool FreezePosition;
        public Entity AttachedTo { get; private set; }
        public Bone? AttachedBone { get; private set; }
        public Vector3 AttachOffset { get; private set; }

        /// <summary>An attached entity follows its owner.</summary>
        public Vector3 Position
        {
            get { return AttachedTo == null ? position : AttachedTo.Position + AttachOffset; }
            set { position = value; }
        }

        internal void Attach(Entity owner, Bone? bone, Vector3 offset)
        {
            AttachedTo = owner;
            AttachedBone = bone;
            AttachOffset = offset;
        }

        /// <summary>Leaves the entity where it is, attached to nothing.</summary>
        public void Detach()
        {
            position = Position;
            AttachedTo = null;
            AttachedBone = null;
        }

        public static bool operator ==(Entity a, Entity b) { return ReferenceEquals(a, b); }
        public static bool operator !=(Entity a, Entity b) { return !ReferenceEquals(a, b); }
        public override bool Equals(object obj) { return ReferenceEquals(this, obj); }
        public override int GetHashCode() { return base.GetHashCode(); }
    }

    public class Object : Entity
    {
        /// <summary>Takes the object out of the world.</summary>
        public void Delete() { Engine.Entities.Remove(this); }

        /// <summary>
        /// The rotation argument is ignored, so the object keeps no turn relative to the bone,
        /// whereas the script hook attaches with that rotation.
        /// </summary>
        public void AttachToPed(Ped ped, Bone bone, Vector3 offset, Vector3 rotation) { Attach(ped, bone, offset); }
    }

    public class Vehicle : Entity
    {
    }

    public class Ped : Entity
    {
        public Ped()
        {
            Health = 100;
            // Direction stays (0, 1, 0) for the ped's whole life in this stub, while in the game
            // it follows the ped's heading.
            Direction = new Vector3(0, 1, 0);
            Weapons = new PedWeapons();
            Animation = new PedAnimation();
            AnimationSpeed = 1;
        }

        public int Health { get; set; }
        public Vector3 Direction { get; private set; }
        public PedWeapons Weapons { get; private set; }
        public PedAnimation Animation { get; private set; }
        public bool isShooting { get; set; }
        public bool isOnScreen { get; set; }
        public bool isInCombat { get; set; }
        /// <summary>Damage taken by body part; part 0 is the head.</summary>
        public readonly Dictionary<int, int> BodyPartDamage = new Dictionary<int, int>();
        /// <summary>Set by SET_CHAR_ALL_ANIMS_SPEED.</summary>
        public float AnimationSpeed { get; internal set; }
    }

    public class Player
    {
        public Player(Ped character) { Character = character; CanControlCharacter = true; }
        public Ped Character { get; private set; }
        public bool CanControlCharacter { get; set; }
    }

    public static class World
    {
        private static T Add<T>(T entity, Model model, Vector3 position) where T : Entity
        {
            entity.Model = model;
            entity.Position = position;
            Engine.Entities.Add(entity);
            return entity;
        }

        public static Object CreateObject(Model model, Vector3 position) { return Add(new Object(), model, position); }
        public static Vehicle CreateVehicle(Model model, Vector3 position) { return Add(new Vehicle(), model, position); }
        public static Vehicle CreateVehicle(Vector3 position) { return CreateVehicle("", position); }
        public static Ped CreatePed(Model model, Vector3 position) { return Add(new Ped(), model, position); }
        public static Ped CreatePed(Vector3 position) { return CreatePed("", position); }

        public static Ped[] GetPeds(Vector3 position, float radius)
        {
            return Engine.Entities.OfType<Ped>().Where(p => p.Position.DistanceTo(position) <= radius).ToArray();
        }

        public static Object[] GetAllObjects(Model model)
        {
            return Engine.Entities.OfType<Object>().Where(o => o.Model == model).ToArray();
        }
    }

    public enum Weapon
    {
        None = -1, Unarmed = 0,
        Handgun_Glock, Handgun_DesertEagle, SMG_Uzi, SMG_MP5, Shotgun_Basic, Shotgun_Baretta, Rifle_AK47, Rifle_M4,
        Episodic_2, Episodic_6, Episodic_7, Episodic_9, Episodic_10, Episodic_11, Episodic_12, Episodic_13, Episodic_24
    }

    /// <summary>One weapon a ped has, with its ammo. It compares with and converts to its Weapon type.</summary>
    public class PedWeapon
    {
        public PedWeapon(Weapon type) { Type = type; }
        public Weapon Type { get; private set; }
        public int Ammo { get; set; }
        /// <summary>The clip holds up to 30 of the ped's rounds.</summary>
        public int AmmoInClip { get { return Math.Min(Ammo, 30); } }

        public static implicit operator Weapon(PedWeapon w) { return w.Type; }
        public static bool operator ==(PedWeapon a, Weapon b) { return a.Type == b; }
        public static bool operator !=(PedWeapon a, Weapon b) { return a.Type != b; }
        public override bool Equals(object obj) { return obj is Weapon && Type == (Weapon)obj; }
        public override int GetHashCode() { return (int)Type; }
    }

    public class PedWeapons
    {
        private readonly Dictionary<Weapon, PedWeapon> weapons = new Dictionary<Weapon, PedWeapon>();
        private Weapon current = Weapon.Unarmed;

        public PedWeapon this[Weapon type]
        {
            get
            {
                PedWeapon w;
                if (!weapons.TryGetValue(type, out w)) weapons[type] = w = new PedWeapon(type);
                return w;
            }
        }

        public PedWeapon Current { get { return this[current]; } }
        public PedWeapon FromType(Weapon type) { return this[type]; }
        public void Select(Weapon type) { current = type; }

        public PedWeapon Glock { get { return this[Weapon.Handgun_Glock]; } }
        public PedWeapon DesertEagle { get { return this[Weapon.Handgun_DesertEagle]; } }
        public PedWeapon MP5 { get { return this[Weapon.SMG_MP5]; } }
        public PedWeapon Uzi { get { return this[Weapon.SMG_Uzi]; } }
        public PedWeapon BarettaShotgun { get { return this[Weapon.Shotgun_Baretta]; } }
        public PedWeapon BasicShotgun { get { return this[Weapon.Shotgun_Basic]; } }
        public PedWeapon AssaultRifle_M4 { get { return this[Weapon.Rifle_M4]; } }
        public PedWeapon AssaultRifle_AK47 { get { return this[Weapon.Rifle_AK47]; } }
    }

    public class AnimationSet
    {
        public AnimationSet(string name) { Name = name; }
        public string Name { get; private set; }
    }

    [Flags]
    public enum AnimationFlags { None = 0, Unknown09 = 1 << 8, Unknown11 = 1 << 10 }

    /// <summary>
    /// The ped's one playing animation. Each runs for Duration ms of game clock, whatever
    /// Game.TimeScale says, so no script loop that waits on one can hang.
    /// </summary>
    public class PedAnimation
    {
        public const int Duration = 500;
        private string playing;
        private int started;

        /// <summary>
        /// The speed and flags arguments are ignored, so every animation runs at one rate for
        /// Duration ms, whereas the script hook plays it at the given speed and with the given
        /// flags.
        /// </summary>
        public void Play(AnimationSet set, string name, float speed, AnimationFlags flags)
        {
            playing = set.Name + "/" + name;
            started = Engine.Clock;
        }

        public bool isPlaying(AnimationSet set, string name)
        {
            return playing == set.Name + "/" + name && Engine.Clock - started < Duration;
        }

        /// <summary>Progress from 0 to 1 while it plays, 0 otherwise.</summary>
        public float GetCurrentAnimationTime(AnimationSet set, string name)
        {
            return isPlaying(set, name) ? (Engine.Clock - started) / (float)Duration : 0;
        }
    }
}
