// Stand-in for the CAD program's documents (parts, assemblies, drawings), kept in plain text files.
//
// Document file format: one key=value a line; blank lines and lines starting with # are ignored.
// The document type comes from the extension: .sldprt part, .sldasm assembly, .slddrw drawing.
//   component=PATH[;excluded][;suppressed]    assembly: a component (excluded from the BOM, suppressed)
//   basepart=PATH                             part: a base part, seen as a Stock feature named after the file
//   sheet=NAME;PAPERSIZE;ORIENTATION[;SCALE]  drawing: a sheet; PAPERSIZE a swDwgPaperSizes_e number,
//                                             ORIENTATION portrait|landscape (or 1|2), SCALE e.g. 1:2 (default 1:1)
//   view=MODELPATH                            drawing: a view of a model, on the sheet above
//   property=NAME;TYPE;VALUE                  custom property; TYPE a swCustomInfoType_e number or
//                                             Text|Number|Double|YesNo|Date|Unknown
//   summary=FIELD;VALUE                       summary field; FIELD a swSummInfoField_e number or its name
//                                             (Title, Subject, Author, Keywords, Comment, SavedBy, CreateDate,
//                                             SaveDate, CreateDate2, SaveDate2)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SldWorks;

namespace SwHost
{
    public class SwComponentEntry
    {
        public string Path;
        public string Name;
        public bool Excluded;
        public bool Suppressed;
    }

    public class SwProperty
    {
        public string Name;
        public int Type;
        public string Value;
    }

    public abstract class SwDocument : ModelDoc2
    {
        public static readonly string[] SummaryNames = { "Title", "Subject", "Author", "Keywords", "Comment", "SavedBy", "CreateDate", "SaveDate", "CreateDate2", "SaveDate2" };

        internal readonly SwApplication App;
        public string Path { get; internal set; }
        public int DocType { get; private set; }
        public bool ReadOnly { get; internal set; }
        public bool Dirty { get; internal set; }
        public bool IsVisible { get; internal set; }
        public bool Closing { get; internal set; }
        public bool Active { get { return App.Active == this; } }
        public List<SwComponentEntry> Components { get; } = new List<SwComponentEntry>();
        public List<string> BaseParts { get; } = new List<string>();
        public List<SwSheet> Sheets { get; } = new List<SwSheet>();
        public List<SwProperty> Properties { get; } = new List<SwProperty>();
        public string[] Summary { get; private set; } = new string[10];
        public object Pane { get; internal set; }
        public SwPageSetup DocPageSetup { get; } = new SwPageSetup();
        public int UsePageSetup { get; set; } = 2;
        public string Printer { get; set; } = "";
        internal int CurrentSheet;
        internal int ViewCounter;

        protected SwDocument(SwApplication app, string path, int type)
        {
            App = app;
            Path = path;
            DocType = type;
        }

        public static int TypeOfPath(string path)
        {
            string p = path.ToLowerInvariant();
            if (p.EndsWith(".sldprt")) return 1;
            if (p.EndsWith(".sldasm")) return 2;
            if (p.EndsWith(".slddrw")) return 3;
            return 0;
        }

        public static string TypeName(int type)
        {
            switch (type)
            {
                case 1: return "part";
                case 2: return "assembly";
                case 3: return "drawing";
                default: return "none";
            }
        }

        internal static SwDocument Create(SwApplication app, string path)
        {
            switch (TypeOfPath(path))
            {
                case 1: return new SwPart(app, path);
                case 2: return new SwAssembly(app, path);
                case 3: return new SwDrawing(app, path);
                default: return null;
            }
        }

        public static string FileName(string path)
        {
            int i = path.LastIndexOfAny(new[] { '\\', '/' });
            return i < 0 ? path : path.Substring(i + 1);
        }

        public static string ShortName(string path)
        {
            string name = FileName(path);
            int dot = name.LastIndexOf('.');
            return dot > 0 ? name.Substring(0, dot) : name;
        }

        public string Title { get { return FileName(Path); } }

        public int HandlerCount
        {
            get { return Delegates().Sum(d => d == null ? 0 : d.GetInvocationList().Length); }
        }

        protected virtual IEnumerable<Delegate> Delegates()
        {
            return new Delegate[] { AddItemNotify, RenameItemNotify, DeleteItemNotify, ModifyNotify, FileReloadNotify, FileSavePostNotify, DestroyNotify };
        }

        // The paths this document needs loaded: unsuppressed components, base parts, viewed models.
        public List<string> References()
        {
            var refs = new List<string>();
            foreach (var c in Components) if (!c.Suppressed) refs.Add(c.Path);
            refs.AddRange(BaseParts);
            foreach (var s in Sheets) foreach (var v in s.Views) refs.Add(v.ModelPath);
            return refs.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        // ---- file ----

        internal void Read()
        {
            Components.Clear();
            BaseParts.Clear();
            Sheets.Clear();
            Properties.Clear();
            Summary = new string[10];
            CurrentSheet = 0;
            ViewCounter = 0;
            foreach (string raw in File.ReadAllLines(Path))
            {
                string line = raw.Trim();
                int eq = line.IndexOf('=');
                if (line.Length == 0 || line.StartsWith("#") || eq < 0) continue;
                string key = line.Substring(0, eq).Trim().ToLowerInvariant();
                string value = line.Substring(eq + 1).Trim();
                string[] f = value.Split(';').Select(s => s.Trim()).ToArray();
                switch (key)
                {
                    case "component":
                        AddComponentEntry(f[0], f.Skip(1).Any(s => s.Equals("excluded", StringComparison.OrdinalIgnoreCase)),
                                          f.Skip(1).Any(s => s.Equals("suppressed", StringComparison.OrdinalIgnoreCase)));
                        break;
                    case "basepart":
                        BaseParts.Add(value);
                        break;
                    case "sheet":
                        Sheets.Add(SwSheet.Parse(this, f));
                        break;
                    case "view":
                        if (Sheets.Count == 0) Sheets.Add(new SwSheet(this, "Sheet1", 6, 2));
                        AddView(Sheets[Sheets.Count - 1], value);
                        break;
                    case "property":
                        string[] p = value.Split(new[] { ';' }, 3);
                        if (p.Length == 3) Properties.Add(new SwProperty { Name = p[0].Trim(), Type = ParsePropertyType(p[1].Trim()), Value = p[2] });
                        break;
                    case "summary":
                        string[] s2 = value.Split(new[] { ';' }, 2);
                        int field = ParseSummaryField(s2[0].Trim());
                        if (field >= 0 && s2.Length == 2) Summary[field] = s2[1];
                        break;
                }
            }
        }

        internal void Write(string path)
        {
            var sb = new StringBuilder();
            foreach (var c in Components)
                sb.Append("component=").Append(c.Path).Append(c.Excluded ? ";excluded" : "").Append(c.Suppressed ? ";suppressed" : "").Append('\n');
            foreach (var b in BaseParts) sb.Append("basepart=").Append(b).Append('\n');
            foreach (var s in Sheets)
            {
                sb.Append("sheet=").Append(s.Name).Append(';').Append(s.PaperSize).Append(';')
                  .Append(s.Orientation == 1 ? "portrait" : "landscape").Append(';').Append(s.Scale1).Append(':').Append(s.Scale2).Append('\n');
                foreach (var v in s.Views) sb.Append("view=").Append(v.ModelPath).Append('\n');
            }
            foreach (var p in Properties)
                sb.Append("property=").Append(p.Name).Append(';').Append(PropertyTypeName(p.Type)).Append(';').Append(p.Value).Append('\n');
            for (int i = 0; i < Summary.Length; i++)
                if (!string.IsNullOrEmpty(Summary[i])) sb.Append("summary=").Append(SummaryNames[i]).Append(';').Append(Summary[i]).Append('\n');
            File.WriteAllText(path, sb.ToString());
        }

        static int ParsePropertyType(string s)
        {
            int n;
            if (int.TryParse(s, out n)) return n;
            switch (s.ToLowerInvariant())
            {
                case "number": return 3;
                case "double": return 5;
                case "yesno": return 11;
                case "text": return 30;
                case "date": return 64;
                default: return 0;
            }
        }

        static string PropertyTypeName(int type)
        {
            switch (type)
            {
                case 3: return "Number";
                case 5: return "Double";
                case 11: return "YesNo";
                case 30: return "Text";
                case 64: return "Date";
                case 0: return "Unknown";
                default: return type.ToString();
            }
        }

        public static int ParseSummaryField(string s)
        {
            int n;
            if (int.TryParse(s, out n)) return n >= 0 && n < 10 ? n : -1;
            return Array.FindIndex(SummaryNames, x => x.Equals(s, StringComparison.OrdinalIgnoreCase));
        }

        internal SwComponentEntry AddComponentEntry(string path, bool excluded, bool suppressed)
        {
            string shortName = ShortName(path);
            int n = 1;
            foreach (var c in Components)
            {
                int dash = c.Name.LastIndexOf('-');
                int k;
                if (dash > 0 && c.Name.Substring(0, dash).Equals(shortName, StringComparison.OrdinalIgnoreCase)
                    && int.TryParse(c.Name.Substring(dash + 1), out k) && k >= n) n = k + 1;
            }
            var e = new SwComponentEntry { Path = path, Name = shortName + "-" + n, Excluded = excluded, Suppressed = suppressed };
            Components.Add(e);
            return e;
        }

        internal SwView AddView(SwSheet sheet, string modelPath)
        {
            var v = new SwView(sheet, "Drawing View" + (++ViewCounter), modelPath);
            sheet.Views.Add(v);
            return v;
        }

        public SwProperty FindProperty(string name)
        {
            return Properties.FirstOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        }

        // ---- events ----

        public event AddItemNotifyHandler AddItemNotify;
        public event RenameItemNotifyHandler RenameItemNotify;
        public event DeleteItemNotifyHandler DeleteItemNotify;
        public event ModifyNotifyHandler ModifyNotify;
        public event FileReloadNotifyHandler FileReloadNotify;
        public event FileSavePostNotifyHandler FileSavePostNotify;
        public event DestroyNotifyHandler DestroyNotify;

        internal void RaiseAddItem(int entity, string name) { SwApplication.Raise(AddItemNotify, entity, name); }
        internal void RaiseDeleteItem(int entity, string name) { SwApplication.Raise(DeleteItemNotify, entity, name); }
        internal void RaiseModify() { SwApplication.Raise(ModifyNotify); }
        internal void RaiseReload() { SwApplication.Raise(FileReloadNotify); }
        internal void RaiseSavePost(int saveType, string path) { SwApplication.Raise(FileSavePostNotify, saveType, path); }
        internal void RaiseDestroy() { SwApplication.Raise(DestroyNotify); }

        // ---- ModelDoc2 ----

        public string GetPathName() { return Path; }
        public string GetTitle() { return Title; }
        int ModelDoc2.GetType() { return DocType; }
        public bool GetSaveFlag() { return Dirty; }
        public object GetActiveConfiguration() { return new SwConfiguration(this); }

        public object GetNext()
        {
            int i = App.Documents.IndexOf(this);
            return i >= 0 && i + 1 < App.Documents.Count ? App.Documents[i + 1] : null;
        }

        /// <summary>
        /// Always empty in this stub; SOLIDWORKS returns the name of the externally referenced
        /// document when the model has one.
        /// </summary>
        public string GetExternalReferenceName() { return ""; }

        // One entry per base part: the model holding the reference, the referenced file, its feature,
        // the data type, and the status (1 = file found, 0 = broken).
        public void ListExternalFileReferences2(ref object modelPathName, ref object componentPathName, ref object feature, ref object dataType, ref object status, ref object refEntity, ref object featComp)
        {
            int n = BaseParts.Count;
            var models = new string[n];
            var comps = new string[n];
            var feats = new string[n];
            var types = new string[n];
            var states = new int[n];
            var ents = new string[n];
            var fcs = new string[n];
            for (int i = 0; i < n; i++)
            {
                models[i] = Path;
                comps[i] = BaseParts[i];
                feats[i] = ShortName(BaseParts[i]);
                types[i] = "Stock";
                states[i] = File.Exists(BaseParts[i]) ? 1 : 0;
                ents[i] = "";
                fcs[i] = "";
            }
            modelPathName = models;
            componentPathName = comps;
            feature = feats;
            dataType = types;
            status = states;
            refEntity = ents;
            featComp = fcs;
        }

        public int ListExternalFileReferencesCount2() { return BaseParts.Count; }

        public object GetDependencies2(bool traverse, bool searchFlag, bool addReadOnlyInfo)
        {
            return App.Dependencies(this, traverse);
        }

        public bool Save3(int options, ref int errors, ref int warnings)
        {
            warnings = 0;
            // Only option bit 4, which also saves the referenced documents, is read; the other
            // swSaveAsOptions_e bits that SOLIDWORKS honours change nothing here.
            if ((options & 4) != 0)
            {
                foreach (string r in References())
                {
                    var d = App.Find(r);
                    int e = 0, w = 0;
                    if (d != null && d.Dirty && !d.ReadOnly) d.Save3(options, ref e, ref w);
                }
            }
            errors = SaveTo(Path);
            if (errors != 0) return false;
            RaiseSavePost(1, Path);
            return true;
        }

        // Writes the document; 0 on success, 1 when opened read-only, 2 when the file is read-only or cannot be written.
        internal int SaveTo(string path)
        {
            if (ReadOnly && path.Equals(Path, StringComparison.OrdinalIgnoreCase)) return 1;
            if (SwApplication.IsReadOnlyFile(path)) return 2;
            string oldSavedBy = Summary[5], oldSaveDate = Summary[7];
            Summary[5] = Environment.UserName;
            Summary[7] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            try
            {
                Write(path);
            }
            catch (Exception)
            {
                Summary[5] = oldSavedBy;
                Summary[7] = oldSaveDate;
                return 2;
            }
            Dirty = false;
            return 0;
        }

        public bool IsOpenedReadOnly() { return ReadOnly; }
        /// <summary>
        /// Always false in this stub; SOLIDWORKS returns true for a document opened view-only.
        /// </summary>
        public bool IsOpenedViewOnly() { return false; }

        public bool SetReadOnlyState(bool setReadOnly)
        {
            ReadOnly = setReadOnly;
            return true;
        }

        public int ReloadOrReplace(bool readOnly, string replaceFileName, bool discardChanges)
        {
            string file = string.IsNullOrEmpty(replaceFileName) ? Path : replaceFileName;
            if (!File.Exists(file)) return 1;
            Path = file;
            Read();
            Dirty = false;
            ReadOnly = readOnly || SwApplication.IsReadOnlyFile(file);
            App.LoadReferences(this);
            RaiseReload();
            App.Cleanup();
            return 0;
        }

        ModelDocExtension ModelDoc2.Extension { get { return new SwExtension(this); } }
        ModelViewManager ModelDoc2.ModelViewManager { get { return new SwModelViewManager(this); } }

        public bool Visible
        {
            get { return IsVisible; }
            set { if (value) App.Show(this); else App.Hide(this); }
        }

        string ModelDoc2.this[int FieldId]
        {
            get { return FieldId >= 0 && FieldId < 10 ? Summary[FieldId] ?? "" : ""; }
            set { if (FieldId >= 0 && FieldId < 10 && Summary[FieldId] != value) { Summary[FieldId] = value; Dirty = true; } }
        }

        object ModelDoc2.PageSetup { get { return DocPageSetup; } }

        public void PrintOut2(int fromPage, int toPage, int copies, bool collate, string printer, double scale, bool printToFile, string fileName)
        {
            var ranges = fromPage > 0 && toPage >= fromPage ? new List<int[]> { new[] { fromPage, toPage } } : null;
            Printing.Print(this, ranges, copies, collate, printer, printToFile ? fileName : "", scale);
        }
    }

    public class SwPart : SwDocument, PartDoc
    {
        public SwPart(SwApplication app, string path) : base(app, path, 1) { }

        public object FirstFeature()
        {
            // Only Stock features for base parts are listed, so a part without base parts gives
            // null; in SOLIDWORKS a part's feature tree also holds its default features, such as
            // the origin and the planes.
            var features = BaseParts.Select(b => new SwFeature(ShortName(b), "Stock")).ToList();
            for (int i = 0; i + 1 < features.Count; i++) features[i].Next = features[i + 1];
            return features.FirstOrDefault();
        }

        public bool InsertBasePart(string file)
        {
            if (!File.Exists(file) || TypeOfPath(file) != 1) return false;
            BaseParts.Add(file);
            Dirty = true;
            App.LoadReferences(this);
            RaiseAddItem(2, ShortName(file));
            return true;
        }
    }

    public class SwAssembly : SwDocument, AssemblyDoc
    {
        public SwAssembly(SwApplication app, string path) : base(app, path, 2) { }

        public event ComponentStateChangeNotify2Handler ComponentStateChangeNotify2;
        public event BeginInContextEditNotifyHandler BeginInContextEditNotify;
        public event EndInContextEditNotifyHandler EndInContextEditNotify;

        protected override IEnumerable<Delegate> Delegates()
        {
            return base.Delegates().Concat(new Delegate[] { ComponentStateChangeNotify2, BeginInContextEditNotify, EndInContextEditNotify });
        }

        internal void RaiseStateChange(object model, string name, short oldState, short newState)
        {
            SwApplication.Raise(ComponentStateChangeNotify2, model, name, oldState, newState);
        }

        public int ResolveAllLightWeightComponents(bool WarnUser) { return 0; }

        public object AddComponent2(string compName, double X, double Y, double Z)
        {
            // The X, Y and Z position is ignored; SOLIDWORKS places the component at those
            // coordinates.
            int t = TypeOfPath(compName);
            if (!File.Exists(compName) || (t != 1 && t != 2)) return null;
            var entry = AddComponentEntry(compName, false, false);
            Dirty = true;
            App.LoadReferences(this);
            RaiseAddItem(2, entry.Name);
            return new SwComponent(App, entry, "");
        }

        public object FeatureByName(string Name)
        {
            // Only component names are found, each returned as a Reference feature; SOLIDWORKS
            // finds any feature of the assembly by its name.
            var c = Components.FirstOrDefault(e => e.Name.Equals(Name, StringComparison.OrdinalIgnoreCase));
            return c == null ? null : new SwFeature(c.Name, "Reference");
        }
    }

    public class SwDrawing : SwDocument, DrawingDoc
    {
        public SwDrawing(SwApplication app, string path) : base(app, path, 3) { }

        SwSheet Current { get { return Sheets.Count == 0 ? null : Sheets[Math.Min(CurrentSheet, Sheets.Count - 1)]; } }

        public object GetFirstView() { return Current == null ? null : Current.SheetView; }

        public bool ActivateSheet(string Name)
        {
            int i = Sheets.FindIndex(s => s.Name.Equals(Name, StringComparison.OrdinalIgnoreCase));
            if (i < 0) return false;
            CurrentSheet = i;
            return true;
        }

        public object GetCurrentSheet() { return Current; }
        public object GetSheetNames() { return Sheets.Select(s => s.Name).ToArray(); }
        public void SheetPrevious() { if (CurrentSheet > 0) CurrentSheet--; }
        public void SheetNext() { if (CurrentSheet + 1 < Sheets.Count) CurrentSheet++; }

        // Front, top and right views of the model on the current sheet.
        public bool Create3rdAngleViews2(string ModelName)
        {
            int t = TypeOfPath(ModelName);
            if (!File.Exists(ModelName) || (t != 1 && t != 2)) return false;
            if (Sheets.Count == 0) Sheets.Add(new SwSheet(this, "Sheet1", 6, 2));
            SwView first = null;
            for (int i = 0; i < 3; i++)
            {
                var v = AddView(Current, ModelName);
                if (first == null) first = v;
            }
            Dirty = true;
            App.LoadReferences(this);
            RaiseAddItem(2, first.Name);
            return true;
        }
    }
}
