/*
 * Declares a managed view of a COM sketch-line object, so .NET code can read its start and end
 * points and call MakeInfinite through COM interop. No logic runs here: ComImport tells the
 * runtime that the object lives in COM, and each call is forwarded to it. Callers bind either
 * through the vtable, in declaration order, or late-bound by each member's DispId.
 */
namespace SldWorks {
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// FDual allows binding either through IDispatch or directly through the vtable, so member
    /// order and DispIds must both match the COM server.
    /// </summary>
    [System.Runtime.InteropServices.TypeLibTypeAttribute(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    [System.Runtime.InteropServices.GuidAttribute("83A33DC1-27C5-11CE-BFD4-00400513BB57")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    public interface ISketchLine {
        /// <summary>
        /// MarshalAs Struct on an object return means the result arrives as a VARIANT, which the
        /// marshaler converts to a managed value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        [return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.Struct)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object GetStartPoint();
        
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        double IGetStartPoint();
        
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        [return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.Struct)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object GetEndPoint();
        
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        double IGetEndPoint();
        
        /// <summary>
        /// Unlike GetStartPoint, this returns an IDispatch pointer, so the caller receives a COM
        /// object wrapper rather than a converted VARIANT.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        [return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.IDispatch)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object GetStartPoint2();
        
        /// <summary>
        /// The pointer is marshaled as a plain interface and typed as SketchPoint, so no cast from
        /// object is needed.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)]
        SketchPoint IGetStartPoint2();
        
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        [return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.IDispatch)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        object GetEndPoint2();
        
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)]
        SketchPoint IGetEndPoint2();
        
        /// <summary>
        /// The COM server sets each DispId and the member order; changing either would route calls
        /// to the wrong member.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(11)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        bool MakeInfinite();
    }
}
