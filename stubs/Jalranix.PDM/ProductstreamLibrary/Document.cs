// Stand-in for the PDM client's document: vault state of one file, its vault operations and events.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Jalranix.PDM.TypeLibrary;

namespace Jalranix.PDM.ProductstreamLibrary
{
    internal class Document : IDocument
    {
        public event EventActionHandler BeforeSubmit;
        public event EventActionHandler BeforeWrite;
        public event GeneratePreviewHandler GeneratePreview;
        public event EventActionHandler DocumentClose;
        public event DocumentChangedHandler DocumentChanged;

        private readonly Connection connection;
        private DocumentCollectionBase subDocuments;
        private DocumentCollectionBase bomElements;
        private PropertyCollectionBase summaryInformations;
        private PropertyCollectionBase customProperties;
        private bool closing;

        public Document(Connection connection, string fullName)
        {
            this.connection = connection;
            FullName = fullName;
            FileName = Connection.FileNameOf(fullName);
            FileType = Connection.Extension(fullName);
        }

        public string FullName { get; private set; }
        public string FileName { get; private set; }
        public string FileType { get; private set; }

        public DocumentCollectionBase SubDocuments { get { Load(); return subDocuments; } }
        public DocumentCollectionBase BOMElements { get { Load(); return bomElements; } }
        public PropertyCollectionBase SummaryInformations { get { Load(); return summaryInformations; } }
        public PropertyCollectionBase CustomProperties { get { Load(); return customProperties; } }

        public IFileStatus FileStatus
        {
            get
            {
                VaultRecord record = Record();
                return new FileStatus(StatusKey(record), record == null ? "" : record.CheckedOutBy);
            }
        }

        // An unsaved document is known by its title only, without a folder.
        private bool Unsaved { get { return Connection.FolderOf(FullName) == ""; } }

        private string WorkingFile { get { return Connection.Local(FullName); } }

        private VaultRecord Record()
        {
            return Unsaved || connection.VaultFolder == null ? null : VaultRecord.Load(connection.VaultFolder, FullName);
        }

        private bool IsMe(string user)
        {
            return string.Equals(user, connection.User, StringComparison.OrdinalIgnoreCase);
        }

        private FileStatusKey StatusKey(VaultRecord record)
        {
            bool exists = !Unsaved && File.Exists(WorkingFile);
            if (record == null)
            {
                if (!exists)
                    return FileStatusKey.fsk_Unknown_File;
                bool readOnly = (File.GetAttributes(WorkingFile) & FileAttributes.ReadOnly) != 0;
                return readOnly ? FileStatusKey.fsk_Read_Only_File : FileStatusKey.fsk_File_Not_In_Vault;
            }
            if (record.CheckedOutBy != "")
            {
                if (!IsMe(record.CheckedOutBy))
                    return FileStatusKey.fsk_Checked_Out_by_Another_User;
                if (!exists)
                    return FileStatusKey.fsk_Corrupted_File;
                return record.MatchesLatest(WorkingFile)
                    ? FileStatusKey.fsk_Unmodified_Checked_Out_by_Current_User
                    : FileStatusKey.fsk_Checked_Out_by_Current_User;
            }
            if (HasChildCheckedOutByMe(new HashSet<string> { Connection.Key(FullName) }))
                return FileStatusKey.fsk_Checked_In_with_Children;
            return exists && record.MatchesLatest(WorkingFile)
                ? FileStatusKey.fsk_Checked_In_Consistent
                : FileStatusKey.fsk_Newer_File_In_Vault;
        }

        private bool HasChildCheckedOutByMe(HashSet<string> visited)
        {
            foreach (Document child in SubDocuments.OfType<Document>())
            {
                if (!visited.Add(Connection.Key(child.FullName)))
                    continue;
                VaultRecord record = child.Record();
                if ((record != null && IsMe(record.CheckedOutBy)) || child.HasChildCheckedOutByMe(visited))
                    return true;
            }
            return false;
        }

        // The collections start from what the vault stored with the latest version.
        private void Load()
        {
            if (subDocuments != null)
                return;
            subDocuments = new DocumentCollectionBase(true);
            bomElements = new DocumentCollectionBase();
            summaryInformations = new PropertyCollectionBase();
            customProperties = new PropertyCollectionBase();
            VaultRecord record = Record();
            if (record == null)
                return;
            foreach (string path in record.SubDocuments)
                subDocuments.Add(connection.GetDocument(path));
            foreach (string path in record.BOMElements)
                bomElements.Add(connection.GetDocument(path));
            FillProperties(summaryInformations, record.SummaryInformations);
            FillProperties(customProperties, record.CustomProperties);
        }

        private static void FillProperties(PropertyCollectionBase collection, List<string[]> entries)
        {
            foreach (string[] entry in entries)
            {
                IProperty property = collection.NewProperty(entry[0]);
                PropertyType type;
                property.Type = Enum.TryParse(entry[1], out type) ? type : PropertyType.kStringType;
                property.Value = entry[2];
                collection.Add(property);
            }
        }

        private static List<string[]> Entries(PropertyCollectionBase collection)
        {
            return collection.Where(p => p != null).Select(p => new[]
            {
                p.Name ?? "", p.Type.ToString(), Convert.ToString(p.Value, CultureInfo.InvariantCulture) ?? ""
            }).ToList();
        }

        private static bool Cancelled(EventAction action)
        {
            return action == EventAction.EventAction_Stop || action == EventAction.EventAction_Undefined;
        }

        private static EventAction Ask(EventActionHandler handler)
        {
            EventAction action = EventAction.EventAction_Continue;
            if (handler != null)
                handler(ref action);
            return action;
        }

        private void Changed()
        {
            DocumentChangedHandler handler = DocumentChanged;
            if (handler != null)
                handler();
        }

        public void AddDocument(bool recursive)
        {
            if (connection.Connected)
                Submit(recursive, new HashSet<string>());
        }

        // Sub-documents first, so that references are in the vault before the document that uses them.
        private void Submit(bool recursive, HashSet<string> visited)
        {
            if (!visited.Add(Connection.Key(FullName)))
                return;
            if (recursive)
                foreach (Document child in SubDocuments.OfType<Document>().ToList())
                    child.Submit(true, visited);
            if (Unsaved || Record() != null || !File.Exists(WorkingFile))
                return;
            if (!Cancelled(Ask(BeforeSubmit)))
                Write();
        }

        public void CheckIn()
        {
            if (!connection.Connected)
                return;
            VaultRecord record = Record();
            if (record != null && IsMe(record.CheckedOutBy) && File.Exists(WorkingFile))
                Write();
        }

        // Stores the working file as a new version with what the collections hold now; the document ends checked in.
        private void Write()
        {
            if (Cancelled(Ask(BeforeWrite)))
                return;
            VaultRecord record = Record() ?? new VaultRecord(connection.VaultFolder, FullName);
            int number = record.AddVersion(WorkingFile, connection.User);
            record.CheckedOutBy = "";
            record.SubDocuments = SubDocuments.Select(d => d.FullName).ToList();
            record.BOMElements = BOMElements.Select(d => d.FullName).ToList();
            record.SummaryInformations = Entries(SummaryInformations);
            record.CustomProperties = Entries(CustomProperties);
            record.Save();

            string previews = Connection.Join(connection.VaultFolder, "previews");
            Directory.CreateDirectory(Connection.Local(previews));
            GeneratePreviewHandler preview = GeneratePreview;
            if (preview != null)
                preview(Connection.Join(previews, FileName + "." + number + ".dwf"));
            Changed();
        }

        public void CheckOut()
        {
            if (!connection.Connected)
                return;
            VaultRecord record = Record();
            if (record == null || record.CheckedOutBy != "")
                return;
            record.CopyLatestTo(WorkingFile, false);
            record.CheckedOutBy = connection.User;
            record.Save();
            Changed();
        }

        public void UndoCheckOut()
        {
            if (!connection.Connected)
                return;
            VaultRecord record = Record();
            if (record == null || !IsMe(record.CheckedOutBy))
                return;
            record.CopyLatestTo(WorkingFile, true);
            record.CheckedOutBy = "";
            record.Save();
            Changed();
        }

        public void GetLatestVersion()
        {
            if (!connection.Connected)
                return;
            VaultRecord record = Record();
            if (record == null || IsMe(record.CheckedOutBy))
                return;
            record.CopyLatestTo(WorkingFile, true);
            Changed();
        }

        internal void FetchIfMissing()
        {
            VaultRecord record = Record();
            if (record != null && !File.Exists(WorkingFile))
                record.CopyLatestTo(WorkingFile, !IsMe(record.CheckedOutBy));
        }

        public void ShowHistory()
        {
            if (!connection.Connected)
                return;
            VaultRecord record = Record();
            Console.WriteLine("PDM: history of " + FullName + (record == null ? ": not in the vault" : ""));
            if (record == null)
                return;
            foreach (VaultRecord.Version version in record.Versions)
                Console.WriteLine("PDM: version " + version.Number + "  " + version.Date + "  " + version.User);
            if (record.CheckedOutBy != "")
                Console.WriteLine("PDM: checked out by " + record.CheckedOutBy);
        }

        // The state is read from the vault and the working file on each access, so reading it again is telling that it changed.
        public void Refresh(bool all)
        {
            Changed();
        }

        public void Close()
        {
            if (closing)
                return;
            closing = true;
            if (!Cancelled(Ask(DocumentClose)))
                connection.Forget(this);
            closing = false;
        }
    }

    internal class FileStatus : IFileStatus
    {
        public FileStatus(FileStatusKey key, string checkedOutBy)
        {
            StatusKey = key;
            ImageIndex = Connection.FileTypes.Length + (int)key;
            Description = Describe(key, checkedOutBy);
        }

        public FileStatusKey StatusKey { get; private set; }
        public string Description { get; private set; }
        public int ImageIndex { get; private set; }

        private static string Describe(FileStatusKey key, string checkedOutBy)
        {
            switch (key)
            {
                case FileStatusKey.fsk_File_Not_In_Vault: return "Not in the vault";
                case FileStatusKey.fsk_Read_Only_File: return "Read-only file, not in the vault";
                case FileStatusKey.fsk_Checked_In_Consistent: return "Checked in, the working file is the latest version";
                case FileStatusKey.fsk_Newer_File_In_Vault: return "Checked in, the vault holds a newer version";
                case FileStatusKey.fsk_Checked_In_with_Children: return "Checked in, a sub-document is checked out by you";
                case FileStatusKey.fsk_Unmodified_Checked_Out_by_Current_User: return "Checked out by you, unmodified";
                case FileStatusKey.fsk_Checked_Out_by_Current_User: return "Checked out by you, modified";
                case FileStatusKey.fsk_Checked_Out_by_Another_User: return "Checked out by " + checkedOutBy;
                case FileStatusKey.fsk_Corrupted_File: return "Checked out by you, but the working file is missing";
                default: return "Unknown file";
            }
        }
    }
}
