/*
 * Walks Loop2 objects from a native COM enumerator, with Next, Skip, Reset and Clone all acting on
 * the enumerator's single position.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace SldWorks
{
    [ComImport]
    [Guid("BAA5C9A5-CCE2-44D7-979A-88C1720F82AA")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class EnumLoops2Class : IEnumLoops2, EnumLoops2
    {
        /// <summary>
        /// Keep calling until PceltFetched drops below Celt. That is the end signal, since running
        /// out raises no exception here.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Next([In] int Celt, [MarshalAs(UnmanagedType.Interface), Out] out Loop2 Rgelt, [In][Out] ref int PceltFetched);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Skip([In] int Celt);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Reset();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Clone([MarshalAs(UnmanagedType.Interface), Out] out EnumLoops2 Ppenum);
    }
}
