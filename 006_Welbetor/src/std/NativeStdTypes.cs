/*
 * Native-layout structs for interop. StringBuffer has static helpers that edit a 28-byte buffer by
 * raw offsets, and each of the other four structs declares an Assign helper.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace std
{
    /// <summary>
    /// The size is fixed at 28 bytes, so a 4-byte field at offset 20 still fits.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 28)]
    [NativeCppClass]
    [UnsafeValueType]
    internal struct StringBuffer
    {
        /// <summary>
        /// Puts the target into the empty inline state that Reset also leaves (offset 20 is 7,
        /// offset 16 is 0, first two bytes zero), then copies the source from position 0 with the
        /// largest count. The target must not hold a heap pointer, since none is freed here.
        /// </summary>
        public static unsafe void InitializeFrom(StringBuffer* target, StringBuffer* source)
        {
            *(int*)((byte*)target + 20) = 7;
            *(int*)((byte*)target + 16) = 0;
            *(short*)target = 0;
            Module1.AssignSubstring(target, source, 0u, uint.MaxValue);
        }

        public static unsafe void Reset(StringBuffer* buffer)
        {
            // A capacity of 8 or more means the data lives on the heap, so the pointer at offset 0
            // (a whole pointer, 8 bytes under 64 bits) must be freed before resetting to the inline
            // state.
            if (8u <= (uint)(*(int*)((byte*)buffer + 20)))
            {
                Module1.delete(*(void**)buffer);
            }
            *(int*)((byte*)buffer + 20) = 7;
            *(int*)((byte*)buffer + 16) = 0;
            *(short*)buffer = 0;
        }
    }

    [NativeCppClass]
    internal struct NativeStorage
    {
        public static unsafe void Assign(NativeStorage* target, NativeStorage* source)
        {
        }
    }

    [NativeCppClass]
    internal struct NativeRecord
    {
        public static unsafe void Assign(NativeRecord* target, NativeRecord* source)
        {
        }
    }

    [NativeCppClass]
    internal struct NativeCell
    {
        public static unsafe void Assign(NativeCell* target, NativeCell* source)
        {
        }
    }

    [NativeCppClass]
    internal struct NativeBlock
    {
        public static unsafe void Assign(NativeBlock* target, NativeBlock* source)
        {
        }
    }
}
