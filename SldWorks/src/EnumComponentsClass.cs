/*
 * Bridges a native enumerator of Component objects into managed code. Each extern method is
 * carried out by the COM object through the interfaces the class lists.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("51EFB945-D449-11D3-AEBE-00C04F683CBA")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FOleAutomation)]
    public class EnumComponentsClass : IEnumComponents, EnumComponents
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out Component Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumComponents Ppenum);
    }
}
