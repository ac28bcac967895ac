/*
 * Converts between struct values and raw byte arrays using the marshaller's unmanaged layout and
 * size. StructToBytes copies the struct through a temporary unmanaged buffer. BytesToStruct pads
 * or truncates the input to the struct size and then reads it from a pinned copy, so short input
 * leaves the trailing fields zeroed.
 */
using System;
using System.Runtime.InteropServices;

namespace solmetix.Utilities
{
    public class MemoryOperation
    {
        public static byte[] StructToBytes<T>(T st)
        {
            int size = Marshal.SizeOf(typeof(T));
            byte[] bytes = new byte[size];
            IntPtr structPtr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(st, structPtr, false);
            Marshal.Copy(structPtr, bytes, 0, size);
            Marshal.FreeHGlobal(structPtr);
            return bytes;
        }

        public static T BytesToStruct<T>(byte[] data)
        {
            int size = Marshal.SizeOf(typeof(T));
            byte[] bytes = new byte[size];
            Array.Clear(bytes, 0, size);
            Array.Copy(data, 0, bytes, 0, Math.Min(size, data.Length));
            GCHandle handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
            T st = (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
            handle.Free();
            return st;
        }
    }
}
