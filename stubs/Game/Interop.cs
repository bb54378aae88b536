// Stands in for the IL2CPP interop: registering a managed component type with the native side,
// the native array the engine's calls take, and the native runtime's generic List.
using System;
using System.Collections.Generic;

namespace Il2CppInterop.Runtime.Injection
{
    public static class ClassInjector
    {
        internal static readonly HashSet<Type> Registered = new();

        /// <summary>Until this is called, AddComponent refuses a component type the plug-in defines.</summary>
        public static void RegisterTypeInIl2Cpp<T>() where T : class => Registered.Add(typeof(T));
    }
}

namespace Il2CppInterop.Runtime.InteropTypes.Arrays
{
    public class Il2CppStructArray<T> where T : unmanaged
    {
        internal readonly T[] Items;

        public Il2CppStructArray(long size) { Items = new T[size]; }
        private Il2CppStructArray(T[] items) { Items = items; }

        public T this[int i]
        {
            get => Items[i];
            set => Items[i] = value;
        }

        public static implicit operator Il2CppStructArray<T>(T[] items) => new(items);
    }
}

namespace Il2CppSystem.Collections.Generic
{
    public class List<T> : System.Collections.Generic.List<T>
    {
    }
}
