// Stand-in for the PDM client's type library: the interfaces, collections and enums the add-in uses.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Jalranix.PDM.TypeLibrary
{
    public enum FileStatusKey
    {
        fsk_Unknown_File,
        fsk_File_Not_In_Vault,
        fsk_Read_Only_File,
        fsk_Checked_In_Consistent,
        fsk_Newer_File_In_Vault,
        fsk_Checked_In_with_Children,
        fsk_Unmodified_Checked_Out_by_Current_User,
        fsk_Checked_Out_by_Current_User,
        fsk_Checked_Out_by_Another_User,
        fsk_Corrupted_File
    }

    public enum EventAction
    {
        EventAction_Undefined,
        EventAction_Continue,
        EventAction_ContinueWithoutNotify,
        EventAction_Stop
    }

    public enum ShowErrorDialogResult
    {
        ShowErrorDialogResult_Yes,
        ShowErrorDialogResult_No,
        ShowErrorDialogResult_Cancel,
        ShowErrorDialogResult_Help
    }

    public enum ShowErrorDisplayStyle
    {
        ShowErrorDisplayStyle_YesNoCancel
    }

    public enum PropertyType
    {
        kStringType,
        kDoubleType,
        kDateType,
        kBooleanType
    }

    public delegate void EventActionHandler(ref EventAction Action);
    public delegate void GeneratePreviewHandler(string FileName);
    public delegate void DocumentChangedHandler();

    public interface IConnection
    {
        bool Connect(bool silent);
        bool Disconnect();
        void Info();
        void ToFront();
        IDocument GetDocument(string fullFileName);
        void CloseAllDocuments();
        string GetLocalizedString(string name);
        IDocument SelectDocument(string caption, string[] exts);
        void OpenWorkfolder(IDocument doc);
        ShowErrorDialogResult ShowErrorForm(string caption, string message, ShowErrorDisplayStyle style);
        int GetImageIndexByFileType(string fileType);
        ImageList ImageList { get; }
    }

    public interface IFileStatus
    {
        FileStatusKey StatusKey { get; }
        string Description { get; }
        int ImageIndex { get; }
    }

    public interface IDocument
    {
        event EventActionHandler BeforeSubmit;
        event EventActionHandler BeforeWrite;
        event GeneratePreviewHandler GeneratePreview;
        event EventActionHandler DocumentClose;
        event DocumentChangedHandler DocumentChanged;

        IFileStatus FileStatus { get; }
        string FullName { get; }
        string FileName { get; }
        string FileType { get; }
        DocumentCollectionBase SubDocuments { get; }
        DocumentCollectionBase BOMElements { get; }
        PropertyCollectionBase SummaryInformations { get; }
        PropertyCollectionBase CustomProperties { get; }

        void AddDocument(bool recursive);
        void Close();
        void CheckIn();
        void CheckOut();
        void UndoCheckOut();
        void GetLatestVersion();
        void ShowHistory();
        void Refresh(bool all);
    }

    public interface IProperty
    {
        string Name { get; }
        PropertyType Type { get; set; }
        object Value { get; set; }
    }

    // A list of documents, 0-based; Remove drops the first one with the given FullName (case and slash direction ignored).
    public class DocumentCollectionBase : IEnumerable<IDocument>
    {
        private readonly List<IDocument> items = new List<IDocument>();
        private readonly bool distinct;

        // A distinct collection (a document's sub-documents) holds each document once; a BOM may repeat one.
        public DocumentCollectionBase(bool distinct = false)
        {
            this.distinct = distinct;
        }

        public int Count { get { return items.Count; } }

        public IDocument this[int index]
        {
            get { return items[index]; }
        }

        public void Add(IDocument doc)
        {
            if (doc != null && !(distinct && items.Contains(doc)))
                items.Add(doc);
        }

        public void Remove(string fullName)
        {
            int i = items.FindIndex(d => SamePath(d.FullName, fullName));
            if (i >= 0)
                items.RemoveAt(i);
        }

        public void Clear()
        {
            items.Clear();
        }

        public IEnumerator<IDocument> GetEnumerator()
        {
            return items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return items.GetEnumerator();
        }

        private static bool SamePath(string a, string b)
        {
            return string.Equals((a ?? "").Replace('/', '\\'), (b ?? "").Replace('/', '\\'), StringComparison.OrdinalIgnoreCase);
        }
    }

    public class PropertyCollectionBase : IEnumerable<IProperty>
    {
        private readonly List<IProperty> items = new List<IProperty>();

        public int Count { get { return items.Count; } }

        public IProperty NewProperty(string name)
        {
            return new Property(name);
        }

        public void Add(IProperty prop)
        {
            if (prop != null)
                items.Add(prop);
        }

        public void Clear()
        {
            items.Clear();
        }

        public IEnumerator<IProperty> GetEnumerator()
        {
            return items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return items.GetEnumerator();
        }

        private class Property : IProperty
        {
            public Property(string name)
            {
                Name = name;
            }

            public string Name { get; private set; }
            public PropertyType Type { get; set; }
            public object Value { get; set; }
        }
    }
}
