/*
 * Wraps a native enumerator of DrSection objects so managed code can read them one by one, through
 * a cursor shared by all four methods.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("585A6A16-E95B-11D3-AEBC-00C04F603FAF")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumDrSectionsClass : IEnumDrSections, EnumDrSections
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out DrSection Rgelt, [In][Out] ref int PceltFetched);
        /// <summary>
        /// Skip advances by Celt items without returning them, and skipping past the end does not
        /// throw.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumDrSections Ppenum);
    }
}
