/*
 * Walks Loop objects held by a native COM enumerator, and that object, not managed code, executes
 * every extern member.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    /// <summary>
    /// ComImport means the type is defined in COM, and new on this class creates the native object
    /// from the Guid below.
    /// </summary>
    [ComImport]
    [Guid("83A33D5E-27C5-11CE-BFD4-00400513BB57")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FOleAutomation)]
    public class EnumLoopsClass : IEnumLoops, EnumLoops
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out Loop Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumLoops Ppenum);
    }
}
