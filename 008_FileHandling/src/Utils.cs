/*
 * Converts packed structs to and from byte arrays through pinned memory, producing exactly the
 * wire bytes each struct's layout defines. Multi-byte fields keep the host's byte order.
 */
using System.Runtime.InteropServices;

namespace FileHandling
{
    internal static class Utils
    {
        public static byte[] GetBytes<T>(T str)
        {
            byte[] arr = new byte[Marshal.SizeOf(str)];
            GCHandle h = new GCHandle();

            try
            {
                // Pinning stops the array from moving while the marshaler writes through its
                // address. The finally block frees the handle even if marshaling throws.
                h = GCHandle.Alloc(arr, GCHandleType.Pinned);
                Marshal.StructureToPtr(str, h.AddrOfPinnedObject(), false);
            }
            finally
            {
                if (h.IsAllocated)
                    h.Free();
            }
            return arr;
        }

        /// <summary>
        /// arr must hold at least Marshal.SizeOf(T) bytes, because the struct is read straight from
        /// the array's memory.
        /// </summary>
        public static T FromBytes<T>(byte[] arr) where T : struct
        {
            T t = new T();
            GCHandle h = new GCHandle();

            try
            {
                h = GCHandle.Alloc(arr, GCHandleType.Pinned);
                t = (T)Marshal.PtrToStructure(h.AddrOfPinnedObject(), typeof(T));
            }
            finally
            {
                if (h.IsAllocated)
                    h.Free();
            }
            return t;
        }
    }
}
