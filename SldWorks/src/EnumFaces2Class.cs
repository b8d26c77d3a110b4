/*
 * Iterates Face2 objects supplied by a native COM enumerator, and the position is kept in the
 * native object, not in this class.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("5F269D24-E7A6-45B4-8850-15983215B0FE")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumFaces2Class : IEnumFaces2, EnumFaces2
    {
        /// <summary>
        /// Set PceltFetched before calling, because a ref argument must be assigned. Afterwards,
        /// compare it to Celt to see how many items came back.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out Face2 Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumFaces2 Ppenum);
    }
}
