// Stand-in for the CAD program's enumerator and element interfaces that the classes in SldWorks/src implement (types only).
namespace SldWorks
{
    /// <summary>
    /// The element interfaces CoEdge through SketchSegment are empty in this stub. The CAD
    /// program's element interfaces declare geometry and sketch members, such as a face's area or
    /// an edge's curve. An element fetched through these enumerators therefore has nothing to call.
    /// </summary>
    public interface IEnumCoEdges
    {
        void Next(int Celt, out CoEdge Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumCoEdges Ppenum);
    }
    public interface EnumCoEdges : IEnumCoEdges { }

    public interface IEnumComponents2
    {
        void Next(int Celt, out Component2 Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumComponents2 Ppenum);
    }
    public interface EnumComponents2 : IEnumComponents2 { }

    public interface IEnumComponents
    {
        void Next(int Celt, out Component Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumComponents Ppenum);
    }
    public interface EnumComponents : IEnumComponents { }

    public interface IEnumCurves
    {
        void Next(int Celt, out Curve Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumCurves Ppenum);
    }
    public interface EnumCurves : IEnumCurves { }

    public interface IEnumDisplayDimensions
    {
        void Next(int Celt, out DisplayDimension Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumDisplayDimensions Ppenum);
    }
    public interface EnumDisplayDimensions : IEnumDisplayDimensions { }

    public interface IEnumDocuments2
    {
        void Next(int Celt, out ModelDoc2 Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumDocuments2 Ppenum);
    }
    public interface EnumDocuments2 : IEnumDocuments2 { }

    public interface IEnumDocuments
    {
        void Next(int Celt, out ModelDoc Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumDocuments Ppenum);
    }
    public interface EnumDocuments : IEnumDocuments { }

    public interface IEnumDrSections
    {
        void Next(int Celt, out DrSection Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumDrSections Ppenum);
    }
    public interface EnumDrSections : IEnumDrSections { }

    public interface IEnumEdges
    {
        void Next(int Celt, out Edge Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumEdges Ppenum);
    }
    public interface EnumEdges : IEnumEdges { }

    public interface IEnumFaces2
    {
        void Next(int Celt, out Face2 Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumFaces2 Ppenum);
    }
    public interface EnumFaces2 : IEnumFaces2 { }

    public interface IEnumFaces
    {
        void Next(int Celt, out Face Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumFaces Ppenum);
    }
    public interface EnumFaces : IEnumFaces { }

    public interface IEnumLoops2
    {
        void Next(int Celt, out Loop2 Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumLoops2 Ppenum);
    }
    public interface EnumLoops2 : IEnumLoops2 { }

    public interface IEnumLoops
    {
        void Next(int Celt, out Loop Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumLoops Ppenum);
    }
    public interface EnumLoops : IEnumLoops { }

    public interface IEnumModelViews
    {
        void Next(int Celt, out ModelView Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumModelViews Ppenum);
    }
    public interface EnumModelViews : IEnumModelViews { }

    public interface IEnumSketchHatches
    {
        void Next(int Celt, out SketchHatch Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumSketchHatches Ppenum);
    }
    public interface EnumSketchHatches : IEnumSketchHatches { }

    public interface IEnumSketchPoints
    {
        void Next(int Celt, out SketchPoint Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumSketchPoints Ppenum);
    }
    public interface EnumSketchPoints : IEnumSketchPoints { }

    public interface IEnumSketchSegments
    {
        void Next(int Celt, out SketchSegment Rgelt, ref int PceltFetched);
        void Skip(int Celt);
        void Reset();
        void Clone(out EnumSketchSegments Ppenum);
    }
    public interface EnumSketchSegments : IEnumSketchSegments { }

    public interface CoEdge { }
    public interface Component { }
    public interface Curve { }
    public interface DisplayDimension { }
    public interface ModelDoc { }
    public interface DrSection { }
    public interface Edge { }
    public interface Face { }
    public interface Face2 { }
    public interface Loop { }
    public interface Loop2 { }
    public interface ModelView { }
    public interface SketchHatch { }
    public interface SketchPoint { }
    public interface SketchSegment { }
}
