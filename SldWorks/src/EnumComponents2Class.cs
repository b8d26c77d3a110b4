/*
 * Walks Component2 objects held by a native COM enumerator. Next reads from a shared cursor that
 * Skip advances and Reset rewinds.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    /// <summary>
    /// Guid is the class ID the runtime uses to create the COM object when this class is
    /// constructed with new.
    /// </summary>
    [ComImport]
    [Guid("FD27DA22-03E0-4DB9-82DA-FCF94B11A2FE")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumComponents2Class : IEnumComponents2, EnumComponents2
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out Component2 Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumComponents2 Ppenum);
    }
}
