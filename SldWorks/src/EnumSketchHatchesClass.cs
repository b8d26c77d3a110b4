/*
 * Exposes a native COM enumerator of SketchHatch objects to managed code, with the runtime
 * forwarding Next, Skip, Reset and Clone to it.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("54729B8F-4086-11D3-AE9B-00C04F683CBA")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumSketchHatchesClass : IEnumSketchHatches, EnumSketchHatches
    {
        /// <summary>
        /// If the native call reports a failure, it is thrown as an exception. A short read is
        /// reported only through PceltFetched.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out SketchHatch Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumSketchHatches Ppenum);
    }
}
