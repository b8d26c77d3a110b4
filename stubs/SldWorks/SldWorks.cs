// Stand-in for the CAD program's application and document interfaces (types only), as called by the add-in.
using System.Runtime.CompilerServices;

namespace SldWorks
{
    /// <summary>
    /// The CAD program's interop gives these same signatures longer names, such as
    /// DSldWorksEvents_FileNewNotify2EventHandler, so handler types named after this stub don't
    /// carry over.
    /// </summary>
    public delegate int FileNewNotify2Handler(object newDoc, int doctype, string templateName);
    public delegate int DocumentLoadNotifyHandler(string docTitle, string docPath);
    public delegate int FileOpenPostNotifyHandler(string FileName);
    public delegate int ActiveModelDocChangeNotifyHandler();

    public delegate int AddItemNotifyHandler(int EntityType, string itemName);
    public delegate int RenameItemNotifyHandler(int EntityType, string oldName, string NewName);
    public delegate int DeleteItemNotifyHandler(int EntityType, string itemName);
    public delegate int ModifyNotifyHandler();
    public delegate int FileReloadNotifyHandler();
    public delegate int FileSavePostNotifyHandler(int saveType, string FileName);
    public delegate int DestroyNotifyHandler();
    public delegate int ComponentStateChangeNotify2Handler(object componentModel, string CompName, short oldCompState, short newCompState);
    public delegate int BeginInContextEditNotifyHandler(object docBeingEdited, int DocType);
    public delegate int EndInContextEditNotifyHandler(object docBeingEdited, int DocType);

    /// <summary>
    /// Only these members and four events are declared for the application. The CAD program's
    /// application object has many more of both, so any other call compiles only against the real
    /// library.
    /// </summary>
    public interface SldWorks
    {
        bool SetAddinCallbackInfo(int moduleHandle, object callbackObj, int cookie);
        bool AddMenu(int docType, string menuName, int position);
        bool AddMenuItem3(SwConst.swDocumentTypes_e docType, int cookie, string menuItem, int position, string callbackName, string enableName, string hint, string bitmapFile);
        bool RemoveMenu(int docType, string menuName, string menuItem);
        int AddToolbar4(int cookie, string title, string smallBitmap, string largeBitmap, int menuPosition, int docTypes);
        bool AddToolbarCommand2(int cookie, int toolbarId, int imageIndex, string callbackName, string enableName, string tooltip, string hint);
        bool RemoveToolbar2(int cookie, int toolbarId);
        object OpenDoc6(string file, int type, int options, string configuration, ref int errors, ref int warnings);
        object GetOpenDocumentByName(string file);
        object GetFirstDocument();
        object ActiveDoc { get; }
        object ActivateDoc2(string name, bool silent, ref int errors);
        string RevisionNumber();
        object GetAddInObject(string clsid);
        void CloseDoc(string name);
        void QuitDoc(string name);
        object GetDocumentDependencies2(string file, bool traverse, bool searchFlag, bool addReadOnlyInfo);
        bool RunMacro(string file, string moduleName, string procedureName);

        event FileNewNotify2Handler FileNewNotify2;
        event DocumentLoadNotifyHandler DocumentLoadNotify;
        event FileOpenPostNotifyHandler FileOpenPostNotify;
        event ActiveModelDocChangeNotifyHandler ActiveModelDocChangeNotify;
    }

    /// <summary>
    /// This is likewise only a small subset of the CAD program's document members.
    /// </summary>
    public interface ModelDoc2
    {
        string GetPathName();
        string GetTitle();
        int GetType();
        bool GetSaveFlag();
        object GetActiveConfiguration();
        object GetNext();
        string GetExternalReferenceName();
        void ListExternalFileReferences2(ref object modelPathName, ref object componentPathName, ref object feature, ref object dataType, ref object status, ref object refEntity, ref object featComp);
        int ListExternalFileReferencesCount2();
        object GetDependencies2(bool traverse, bool searchFlag, bool addReadOnlyInfo);
        bool Save3(int options, ref int errors, ref int warnings);
        bool IsOpenedReadOnly();
        bool IsOpenedViewOnly();
        bool SetReadOnlyState(bool setReadOnly);
        int ReloadOrReplace(bool readOnly, string replaceFileName, bool discardChanges);
        ModelDocExtension Extension { get; }
        ModelViewManager ModelViewManager { get; }
        bool Visible { get; set; }
        [IndexerName("SummaryInfo")]
        string this[int FieldId] { get; set; }
        string Printer { get; set; }
        object PageSetup { get; }
        void PrintOut2(int fromPage, int toPage, int copies, bool collate, string printer, double scale, bool printToFile, string fileName);
    }

    public interface PartDoc
    {
        object FirstFeature();
        bool InsertBasePart(string file);

        event AddItemNotifyHandler AddItemNotify;
        event RenameItemNotifyHandler RenameItemNotify;
        event DeleteItemNotifyHandler DeleteItemNotify;
        event ModifyNotifyHandler ModifyNotify;
        event FileReloadNotifyHandler FileReloadNotify;
        event FileSavePostNotifyHandler FileSavePostNotify;
        event DestroyNotifyHandler DestroyNotify;
    }

    public interface AssemblyDoc
    {
        int ResolveAllLightWeightComponents(bool WarnUser);
        object AddComponent2(string compName, double X, double Y, double Z);
        object FeatureByName(string Name);

        event AddItemNotifyHandler AddItemNotify;
        event RenameItemNotifyHandler RenameItemNotify;
        event DeleteItemNotifyHandler DeleteItemNotify;
        event ModifyNotifyHandler ModifyNotify;
        event ComponentStateChangeNotify2Handler ComponentStateChangeNotify2;
        event FileReloadNotifyHandler FileReloadNotify;
        event FileSavePostNotifyHandler FileSavePostNotify;
        event DestroyNotifyHandler DestroyNotify;
        event BeginInContextEditNotifyHandler BeginInContextEditNotify;
        event EndInContextEditNotifyHandler EndInContextEditNotify;
    }

    public interface DrawingDoc
    {
        object GetFirstView();
        bool ActivateSheet(string Name);
        object GetCurrentSheet();
        object GetSheetNames();
        void SheetPrevious();
        void SheetNext();
        bool Create3rdAngleViews2(string ModelName);

        event AddItemNotifyHandler AddItemNotify;
        event RenameItemNotifyHandler RenameItemNotify;
        event DeleteItemNotifyHandler DeleteItemNotify;
        event ModifyNotifyHandler ModifyNotify;
        event FileReloadNotifyHandler FileReloadNotify;
        event FileSavePostNotifyHandler FileSavePostNotify;
        event DestroyNotifyHandler DestroyNotify;
    }
}
