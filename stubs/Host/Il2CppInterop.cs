/*
 * Stand-in for Il2CppInterop, which can't be had here. Every wrapped object has a block of native
 * memory behind Pointer, and a class registers the native fields it keeps there, so that a field
 * can be found by name and read at its offset, as on IL2CPP.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Il2CppInterop.Runtime.InteropTypes
{
    public class Il2CppObjectBase
    {
        /// <summary>Room for the object header and the native fields.</summary>
        private const int Size = 64;

        public unsafe IntPtr Pointer { get; } = (IntPtr)NativeMemory.AllocZeroed(Size);
    }
}

namespace Il2CppInterop.Runtime
{
    public static class Il2CppClassPointerStore<T>
    {
        public static readonly IntPtr NativeClassPtr = IL2CPP.ClassOf(typeof(T));
    }

    public static class IL2CPP
    {
        /// <summary>Each class's native block, and the fields (name, native field block) it holds.</summary>
        private static readonly Dictionary<Type, IntPtr> Classes = new();
        private static readonly Dictionary<IntPtr, Dictionary<string, IntPtr>> Fields = new();

        internal static IntPtr ClassOf(Type type)
        {
            lock (Classes)
            {
                if (!Classes.TryGetValue(type, out IntPtr klass))
                {
                    Classes[type] = klass = Marshal.AllocHGlobal(IntPtr.Size);
                    Fields[klass] = new Dictionary<string, IntPtr>();
                    // The class's static constructor registers its native fields.
                    RuntimeHelpers.RunClassConstructor(type.TypeHandle);
                }
                return klass;
            }
        }

        /// <summary>Declares a native field of a class at an offset from the object's start.</summary>
        public static void RegisterField(Type type, string name, int offset)
        {
            IntPtr field = Marshal.AllocHGlobal(sizeof(int));
            Marshal.WriteInt32(field, offset);
            lock (Classes)
            {
                Fields[ClassOf(type)][name] = field;
            }
        }

        /// <summary>The field of that name, or zero when the class has none.</summary>
        public static IntPtr GetIl2CppField(IntPtr clazz, string fieldName)
        {
            lock (Classes)
            {
                return Fields.TryGetValue(clazz, out var fields) && fields.TryGetValue(fieldName, out IntPtr field) ? field : IntPtr.Zero;
            }
        }

        public static uint il2cpp_field_get_offset(IntPtr field) => (uint)Marshal.ReadInt32(field);
    }
}
