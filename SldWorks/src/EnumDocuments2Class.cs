/*
 * Enumerates ModelDoc2 objects through a native COM enumerator, and each extern method runs in
 * that object rather than in managed code.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("FCE9FE1B-A6B2-4AB9-817D-D49F14E7F783")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumDocuments2Class : IEnumDocuments2, EnumDocuments2
    {
        /// <summary>
        /// Example: with Celt 1 and one item left, PceltFetched returns 1 and Rgelt holds that
        /// item; the following call returns 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out ModelDoc2 Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumDocuments2 Ppenum);
    }
}
