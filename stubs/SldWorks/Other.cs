// Stand-in for the CAD program's component, feature, drawing, property, page setup and pane interfaces (types only).
namespace SldWorks
{
    public interface Component2
    {
        /// <summary>
        /// Name2 is read-only here, but the CAD program's Component2.Name2 can also be set to
        /// rename the component.
        /// </summary>
        string Name2 { get; }
        object GetModelDoc();
        bool ExcludeFromBOM { get; }
        object GetChildren();
        string GetPathName();
    }

    public interface Configuration
    {
        object GetRootComponent();
    }

    public interface Feature
    {
        string Name { get; }
        string GetTypeName();
        object GetNextFeature();
    }

    public interface Sheet
    {
        string GetName();
        object GetProperties();
        object PageSetup { get; }
    }

    public interface View
    {
        string Name { get; }
        object GetNextView();
        string GetReferencedModelName();
        string ReferencedConfiguration { get; }
        int GetDisplayMode2();
        bool SetDisplayMode3(bool allViews, int mode, bool allowAutoSwitch, bool useSpecifiedColor);
    }

    public interface ModelDocExtension
    {
        CustomPropertyManager CustomPropertyManager(string configName);
        int UsePageSetup { get; set; }
        PageSetup AppPageSetup { get; }
        void PrintOut2(object pageArray, int copies, bool collate, string printer, string printToFileName);
    }

    public interface CustomPropertyManager
    {
        int GetAll(ref object names, ref object types, ref object values);
        object GetNames();
        string Get(string name);
        void Set(string name, string value);
        int Add2(string name, int type, string value);
    }

    public interface PageSetup
    {
        int GetResolution();
        void SetResolution(bool useDraftQuality, int dpi);
        int PrinterPaperSize { get; set; }
        int PrinterPaperLength { get; set; }
        int PrinterPaperWidth { get; set; }
        double Scale2 { get; set; }
        bool ScaleToFit { get; set; }
        int Orientation { get; set; }
        int PrinterPaperSource { get; set; }
        string LeftHeader { get; set; }
        string CenterHeader { get; set; }
        string RightHeader { get; set; }
        string LeftFooter { get; set; }
        string CenterFooter { get; set; }
        string RightFooter { get; set; }
    }

    public interface ModelViewManager
    {
        object CreateFeatureMgrControl2(string bitmapFile, string progId, string license, string tooltip, int whichPane);
    }

    public interface FeatMgrView
    {
        object GetControl();
    }
}

namespace SWPublished
{
    /// <summary>
    /// This stub makes SwAddin an empty class. In the CAD program it is an interface that declares
    /// ConnectToSW and DisconnectFromSW, so the host finds those methods on the add-in by
    /// reflection.
    /// </summary>
    public class SwAddin { }
}

namespace SwDWFPublisherLib
{
    public interface DWFPublisherImp
    {
        int DWFPublishEnable { get; }
        void DWFinitializeAPI(string document, string target);
        void DWFPublish();
    }
}
