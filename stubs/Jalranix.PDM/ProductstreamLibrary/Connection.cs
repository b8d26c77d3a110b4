// Stand-in for the PDM client's connection: a vault kept in a plain folder, plus the client's console dialogs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Jalranix.PDM.TypeLibrary;

namespace Jalranix.PDM.ProductstreamLibrary
{
    public class Connection : IConnection
    {
        // Image order: the file types first (index 0 = unknown type), then one image per FileStatusKey.
        internal static readonly string[] FileTypes = { ".unknown", ".sldprt", ".sldasm", ".slddrw" };

        private readonly Dictionary<string, Document> documents = new Dictionary<string, Document>();
        private Dictionary<string, string> strings;
        private ImageList imageList;

        internal string VaultFolder;
        internal string User = Environment.UserName;
        internal bool Connected;

        public bool Connect(bool silent)
        {
            string folder = Environment.GetEnvironmentVariable("PDM_VAULT");
            if (string.IsNullOrEmpty(folder))
                folder = Path.Combine(LibraryFolder, "Vault");
            try
            {
                Directory.CreateDirectory(Local(folder));
            }
            catch (Exception)
            {
                Connected = false;
                return false;
            }
            // Documents read from another vault are forgotten.
            if (VaultFolder != null && Key(VaultFolder) != Key(folder))
                documents.Clear();
            VaultFolder = folder;
            string user = Environment.GetEnvironmentVariable("PDM_USER");
            User = string.IsNullOrEmpty(user) ? Environment.UserName : user;
            Connected = true;
            return true;
        }

        public bool Disconnect()
        {
            Connected = false;
            return true;
        }

        public void Info()
        {
            Console.WriteLine("PDM: PDM client (stand-in), vault " + (VaultFolder ?? "(none)") + ", user " + User + ", "
                + (Connected ? "connected" : "not connected"));
        }

        public void ToFront()
        {
            Console.WriteLine("PDM: the PDM client comes to the front");
        }

        public IDocument GetDocument(string fullFileName)
        {
            if (string.IsNullOrEmpty(fullFileName))
                return null;
            Document doc;
            if (!documents.TryGetValue(Key(fullFileName), out doc))
            {
                doc = new Document(this, fullFileName);
                documents[Key(fullFileName)] = doc;
            }
            return doc;
        }

        internal void Forget(Document doc)
        {
            Document known;
            if (documents.TryGetValue(Key(doc.FullName), out known) && known == doc)
                documents.Remove(Key(doc.FullName));
        }

        public void CloseAllDocuments()
        {
            foreach (Document doc in documents.Values.ToList())
                doc.Close();
        }

        public string GetLocalizedString(string name)
        {
            if (strings == null)
                strings = LoadStrings(Path.Combine(LibraryFolder, "Strings.txt"));
            string text;
            return name != null && strings.TryGetValue(name, out text) ? text : "#UNKNOWN#";
        }

        // Lists the stored documents with the given extensions and reads a number or a path; an empty line or end of input cancels.
        public IDocument SelectDocument(string caption, string[] exts)
        {
            if (!Connected)
                return null;
            List<string> paths = VaultRecord.All(VaultFolder).Select(r => r.Path)
                .Where(p => exts == null || exts.Any(e => string.Equals(e, Extension(p), StringComparison.OrdinalIgnoreCase)))
                .OrderBy(p => p, StringComparer.OrdinalIgnoreCase).ToList();
            Console.WriteLine("PDM: " + caption);
            for (int i = 0; i < paths.Count; i++)
                Console.WriteLine("PDM: " + (i + 1) + " " + paths[i]);
            Console.WriteLine("PDM: number or path (empty line cancels)?");
            string line = (Console.ReadLine() ?? "").Trim();
            if (line == "")
                return null;
            string path = line;
            int number;
            if (int.TryParse(line, out number))
            {
                if (number < 1 || number > paths.Count)
                    return null;
                path = paths[number - 1];
            }
            var doc = (Document)GetDocument(path);
            doc.FetchIfMissing();
            return doc;
        }

        public void OpenWorkfolder(IDocument doc)
        {
            string folder = doc == null ? "" : FolderOf(doc.FullName);
            Console.WriteLine(folder == "" ? "PDM: no working folder" : "PDM: working folder " + folder);
        }

        public ShowErrorDialogResult ShowErrorForm(string caption, string message, ShowErrorDisplayStyle style)
        {
            Console.WriteLine("PDM: " + caption);
            Console.WriteLine("PDM: " + message);
            Console.WriteLine("PDM: yes, no, cancel or help?");
            switch ((Console.ReadLine() ?? "").Trim().ToLowerInvariant())
            {
                case "yes":
                case "y":
                    return ShowErrorDialogResult.ShowErrorDialogResult_Yes;
                case "no":
                case "n":
                    return ShowErrorDialogResult.ShowErrorDialogResult_No;
                case "help":
                case "h":
                    return ShowErrorDialogResult.ShowErrorDialogResult_Help;
                default:
                    return ShowErrorDialogResult.ShowErrorDialogResult_Cancel;
            }
        }

        public int GetImageIndexByFileType(string fileType)
        {
            int index = Array.IndexOf(FileTypes, (fileType ?? "").ToLowerInvariant());
            return index < 0 ? 0 : index;
        }

        public ImageList ImageList
        {
            get
            {
                if (imageList == null)
                {
                    imageList = new ImageList();
                    imageList.ImageSize = new Size(16, 16);
                    foreach (string name in FileTypes.Concat(Enum.GetNames(typeof(FileStatusKey))))
                        imageList.Images.Add(name, new Bitmap(16, 16));
                }
                return imageList;
            }
        }

        private static string LibraryFolder
        {
            get { return Path.GetDirectoryName(typeof(Connection).Assembly.Location); }
        }

        private static Dictionary<string, string> LoadStrings(string file)
        {
            var table = new Dictionary<string, string>();
            if (!File.Exists(file))
                return table;
            foreach (string line in File.ReadAllLines(file))
            {
                int eq = line.IndexOf('=');
                if (line.StartsWith("#") || eq < 0)
                    continue;
                table[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).TrimEnd('\r');
            }
            return table;
        }

        // Paths: the store is keyed case-insensitively with '\' and '/' alike; file calls get the local separator.
        internal static string Key(string path)
        {
            return path.Replace('/', '\\').ToLowerInvariant();
        }

        internal static string Local(string path)
        {
            return Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
        }

        internal static string FileNameOf(string path)
        {
            return path.Substring(path.LastIndexOfAny(new[] { '\\', '/' }) + 1);
        }

        internal static string FolderOf(string path)
        {
            int slash = path.LastIndexOfAny(new[] { '\\', '/' });
            return slash < 0 ? "" : path.Substring(0, slash);
        }

        internal static string Extension(string path)
        {
            string name = FileNameOf(path);
            int dot = name.LastIndexOf('.');
            return dot < 0 ? "" : name.Substring(dot);
        }

        // Joins in the separator style of the folder as given.
        internal static string Join(string folder, string name)
        {
            char separator = folder.Contains("\\") ? '\\' : '/';
            return folder.TrimEnd('\\', '/') + separator + name;
        }
    }
}
