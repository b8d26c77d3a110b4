/*
 * Gives managed code a cursor over Curve objects kept by a native COM enumerator, and each call
 * below runs in the native object.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("5B57E3BD-7139-11D3-AEA2-00C04F683CBA")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumCurvesClass : IEnumCurves, EnumCurves
    {
        /// <summary>
        /// A failing native result is thrown as an exception. Reaching the end is not thrown and
        /// shows only as a fetched count below Celt.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out Curve Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumCurves Ppenum);
    }
}
