/*
 * Holds 32 integers in a packed sequential layout for native interop; Init must run before either
 * copy method, which each move exactly 32 elements.
 */
using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib.Native
{
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct NativeLicData
    {
        /// <summary>
        /// Marshalled inline as 32 ints, which is 128 bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public int[] bits;

        public void Init()
        {
            this.bits = new int[32];
        }

        public void CopyArrayToStruct(int[] a)
        {
            for (int i = 0; i < 32; i++)
            {
                this.bits[i] = a[i];
            }
        }

        public void CopyStructToArray(ref int[] a)
        {
            for (int i = 0; i < 32; i++)
            {
                a[i] = this.bits[i];
            }
        }
    }
}
