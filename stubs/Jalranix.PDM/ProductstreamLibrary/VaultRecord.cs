// Stand-in for the PDM server's store: one folder per document under <vault>/docs, with its versions and a plain text index.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Jalranix.PDM.ProductstreamLibrary
{
    // index.txt lines: path=, checkedoutby=, version=N;DATE;USER;FILE, sub=PATH, bom=PATH,
    // summary=NAME;TYPE;VALUE and custom=NAME;TYPE;VALUE (names and values with % ; CR LF escaped as %25 %3B %0D %0A).
    internal class VaultRecord
    {
        internal class Version
        {
            public int Number;
            public string Date;
            public string User;
            public string File;
        }

        private readonly string folder;

        public string Path;
        public string CheckedOutBy = "";
        public List<Version> Versions = new List<Version>();
        public List<string> SubDocuments = new List<string>();
        public List<string> BOMElements = new List<string>();
        public List<string[]> SummaryInformations = new List<string[]>();
        public List<string[]> CustomProperties = new List<string[]>();

        public VaultRecord(string vault, string path)
        {
            folder = FolderFor(vault, path);
            Path = path;
        }

        private VaultRecord(string folder)
        {
            this.folder = folder;
        }

        private static string DocsFolder(string vault)
        {
            return System.IO.Path.Combine(Connection.Local(vault), "docs");
        }

        private static string FolderFor(string vault, string path)
        {
            byte[] hash;
            using (MD5 md5 = MD5.Create())
                hash = md5.ComputeHash(Encoding.UTF8.GetBytes(Connection.Key(path)));
            string id = BitConverter.ToString(hash, 0, 4).Replace("-", "").ToLowerInvariant();
            return System.IO.Path.Combine(DocsFolder(vault), Connection.FileNameOf(path) + "_" + id);
        }

        public static VaultRecord Load(string vault, string path)
        {
            string folder = FolderFor(vault, path);
            return File.Exists(System.IO.Path.Combine(folder, "index.txt")) ? Read(folder) : null;
        }

        public static IEnumerable<VaultRecord> All(string vault)
        {
            string docs = DocsFolder(vault);
            if (!Directory.Exists(docs))
                return Enumerable.Empty<VaultRecord>();
            return Directory.GetDirectories(docs)
                .Where(f => File.Exists(System.IO.Path.Combine(f, "index.txt")))
                .Select(Read).ToList();
        }

        private static VaultRecord Read(string folder)
        {
            var record = new VaultRecord(folder);
            foreach (string line in File.ReadAllLines(System.IO.Path.Combine(folder, "index.txt")))
            {
                int eq = line.IndexOf('=');
                if (eq < 0)
                    continue;
                string value = line.Substring(eq + 1);
                switch (line.Substring(0, eq))
                {
                    case "path": record.Path = value; break;
                    case "checkedoutby": record.CheckedOutBy = value; break;
                    case "sub": record.SubDocuments.Add(value); break;
                    case "bom": record.BOMElements.Add(value); break;
                    case "summary": record.SummaryInformations.Add(SplitProperty(value)); break;
                    case "custom": record.CustomProperties.Add(SplitProperty(value)); break;
                    case "version":
                        string[] parts = value.Split(new[] { ';' }, 4);
                        record.Versions.Add(new Version { Number = int.Parse(parts[0]), Date = parts[1], User = parts[2], File = parts[3] });
                        break;
                }
            }
            return record;
        }

        public void Save()
        {
            var lines = new List<string> { "path=" + Path, "checkedoutby=" + CheckedOutBy };
            lines.AddRange(Versions.Select(v => "version=" + v.Number + ";" + v.Date + ";" + v.User + ";" + v.File));
            lines.AddRange(SubDocuments.Select(p => "sub=" + p));
            lines.AddRange(BOMElements.Select(p => "bom=" + p));
            lines.AddRange(SummaryInformations.Select(p => "summary=" + JoinProperty(p)));
            lines.AddRange(CustomProperties.Select(p => "custom=" + JoinProperty(p)));
            Directory.CreateDirectory(folder);
            File.WriteAllLines(System.IO.Path.Combine(folder, "index.txt"), lines);
        }

        // Copies the working file into the record's folder as the next version and returns its number.
        public int AddVersion(string workingFile, string user)
        {
            int number = Versions.Count + 1;
            string file = "v" + number + Connection.Extension(Path);
            Directory.CreateDirectory(folder);
            File.WriteAllBytes(System.IO.Path.Combine(folder, file), File.ReadAllBytes(workingFile));
            Versions.Add(new Version
            {
                Number = number,
                Date = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                User = user,
                File = file
            });
            return number;
        }

        private string LatestFile
        {
            get { return System.IO.Path.Combine(folder, Versions[Versions.Count - 1].File); }
        }

        public bool MatchesLatest(string workingFile)
        {
            return File.ReadAllBytes(workingFile).SequenceEqual(File.ReadAllBytes(LatestFile));
        }

        // Writes the latest version over the working file where it differs, and leaves the file
        // read-only unless it is checked out to this user, as a vault client does.
        public void CopyLatestTo(string workingFile, bool readOnly)
        {
            if (File.Exists(workingFile))
                File.SetAttributes(workingFile, File.GetAttributes(workingFile) & ~FileAttributes.ReadOnly);
            if (!File.Exists(workingFile) || !MatchesLatest(workingFile))
            {
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(workingFile));
                File.WriteAllBytes(workingFile, File.ReadAllBytes(LatestFile));
            }
            if (readOnly)
                File.SetAttributes(workingFile, File.GetAttributes(workingFile) | FileAttributes.ReadOnly);
        }

        private static string JoinProperty(string[] property)
        {
            return string.Join(";", property.Select(Escape));
        }

        private static string[] SplitProperty(string value)
        {
            string[] parts = value.Split(new[] { ';' }, 3).Select(Unescape).ToArray();
            return parts.Length == 3 ? parts : new[] { parts[0], "", "" };
        }

        private static string Escape(string text)
        {
            return text.Replace("%", "%25").Replace(";", "%3B").Replace("\r", "%0D").Replace("\n", "%0A");
        }

        private static string Unescape(string text)
        {
            return text.Replace("%0A", "\n").Replace("%0D", "\r").Replace("%3B", ";").Replace("%25", "%");
        }
    }
}
