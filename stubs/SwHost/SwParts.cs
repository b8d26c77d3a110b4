// Stand-in for the CAD program's document parts: components, features, sheets, views, properties, page setups, panes, printing and the DWF publisher.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SldWorks;
using SwDWFPublisherLib;

namespace SwHost
{
    /// <summary>
    /// Imitates the CAD API's document objects on top of SwDocument and SwApplication. Components
    /// walk an assembly by finding each entry's document again through the application. Sheets,
    /// views, custom properties and page setups hold their values in memory. Printing and DWF
    /// publishing write a plain text report instead of real output.
    /// </summary>
    public class SwConfiguration : Configuration
    {
        readonly SwDocument doc;
        public SwConfiguration(SwDocument doc) { this.doc = doc; }

        // Parts have no root component.
        public object GetRootComponent() { return doc.DocType == 2 ? new SwComponent(doc) : null; }
    }

    public class SwComponent : Component2
    {
        readonly SwApplication app;
        readonly SwComponentEntry entry;
        readonly string prefix;
        readonly SwDocument root;

        public SwComponent(SwApplication app, SwComponentEntry entry, string prefix)
        {
            this.app = app;
            this.entry = entry;
            this.prefix = prefix;
        }

        public SwComponent(SwDocument assembly)
        {
            app = assembly.App;
            root = assembly;
            prefix = "";
        }

        public string Name2 { get { return root != null ? "" : prefix + entry.Name; } }
        public bool ExcludeFromBOM { get { return entry != null && entry.Excluded; } }
        public string GetPathName() { return root != null ? root.Path : entry.Path; }

        public object GetModelDoc()
        {
            if (root != null) return root;
            return entry.Suppressed ? null : app.Find(entry.Path);
        }

        public object GetChildren()
        {
            var doc = GetModelDoc() as SwDocument;
            if (doc == null || doc.DocType != 2) return new object[0];
            string p = root != null ? "" : Name2 + "/";
            return doc.Components.Select(e => (object)new SwComponent(app, e, p)).ToArray();
        }
    }

    public class SwFeature : Feature
    {
        internal SwFeature Next;
        readonly string name, typeName;
        public SwFeature(string name, string typeName) { this.name = name; this.typeName = typeName; }
        public string Name { get { return name; } }
        public string GetTypeName() { return typeName; }
        public object GetNextFeature() { return Next; }
    }

    public class SwSheet : Sheet
    {
        // Width and height in metres of each swDwgPaperSizes_e size, landscape.
        static readonly double[,] Sizes = {
            { 0.2794, 0.2159 }, { 0.2794, 0.2159 }, { 0.4318, 0.2794 }, { 0.5588, 0.4318 }, { 0.8636, 0.5588 }, { 1.1176, 0.8636 },
            { 0.297, 0.21 }, { 0.297, 0.21 }, { 0.42, 0.297 }, { 0.594, 0.42 }, { 0.841, 0.594 }, { 1.189, 0.841 }, { 0.3, 0.2 } };

        readonly SwDocument doc;
        public string Name { get; set; }
        public int PaperSize { get; set; }
        public int Orientation { get; set; }
        public double Scale1 { get; set; } = 1;
        public double Scale2 { get; set; } = 1;
        public List<SwView> Views { get; } = new List<SwView>();
        public SwView SheetView { get; }
        public SwPageSetup SheetPageSetup { get; } = new SwPageSetup();

        public SwSheet(SwDocument doc, string name, int paperSize, int orientation)
        {
            this.doc = doc;
            Name = name;
            PaperSize = paperSize;
            Orientation = orientation;
            SheetView = new SwView(this, null, "");
            SheetPageSetup.Orientation = orientation;
        }

        internal static SwSheet Parse(SwDocument doc, string[] f)
        {
            int size;
            if (f.Length < 2 || !int.TryParse(f[1], out size) || size < 0 || size > 12) size = 6;
            int orientation = size == 1 || size == 7 ? 1 : 2;
            if (f.Length > 2 && f[2] != "")
                orientation = f[2].StartsWith("p", StringComparison.OrdinalIgnoreCase) || f[2] == "1" ? 1 : 2;
            var s = new SwSheet(doc, f[0], size, orientation);
            if (f.Length > 3)
            {
                string[] sc = f[3].Split(':');
                double a, b;
                if (sc.Length == 2 && double.TryParse(sc[0], out a) && double.TryParse(sc[1], out b)) { s.Scale1 = a; s.Scale2 = b; }
            }
            return s;
        }

        public double Width { get { return Orientation == 1 ? Sizes[PaperSize, 1] : Sizes[PaperSize, 0]; } }
        public double Height { get { return Orientation == 1 ? Sizes[PaperSize, 0] : Sizes[PaperSize, 1]; } }

        public string GetName() { return Name; }

        // [0] paper size, [1] template, [2] scale numerator, [3] scale denominator, [4] first angle, [5] width, [6] height (m), [7] custom
        public object GetProperties() { return new double[] { PaperSize, 0, Scale1, Scale2, 0, Width, Height, 0 }; }

        object Sheet.PageSetup { get { return SheetPageSetup; } }
    }

    public class SwView : View
    {
        readonly SwSheet sheet;
        readonly string name;
        public string ModelPath { get; }
        public int DisplayMode { get; set; }

        // name null: the view that is the sheet itself.
        public SwView(SwSheet sheet, string name, string modelPath)
        {
            this.sheet = sheet;
            this.name = name;
            ModelPath = modelPath;
        }

        public string Name { get { return name ?? sheet.Name; } }
        public string GetReferencedModelName() { return ModelPath; }
        /// <summary>
        /// Every model view here reports the fixed configuration name "Default", whereas a real
        /// view reports the configuration it was created from.
        /// </summary>
        public string ReferencedConfiguration { get { return name == null ? "" : "Default"; } }
        public int GetDisplayMode2() { return DisplayMode; }

        public object GetNextView()
        {
            int i = name == null ? 0 : sheet.Views.IndexOf(this) + 1;
            return i < sheet.Views.Count ? sheet.Views[i] : null;
        }

        /// <summary>
        /// This stub ignores allowAutoSwitch and useSpecifiedColor and always returns true; the
        /// real method applies both options and reports whether the change succeeded.
        /// </summary>
        public bool SetDisplayMode3(bool allViews, int mode, bool allowAutoSwitch, bool useSpecifiedColor)
        {
            if (allViews) foreach (var v in sheet.Views) v.DisplayMode = mode;
            DisplayMode = mode;
            return true;
        }
    }

    public class SwExtension : ModelDocExtension
    {
        readonly SwDocument doc;
        public SwExtension(SwDocument doc) { this.doc = doc; }

        public CustomPropertyManager CustomPropertyManager(string configName) { return new SwCustomPropertyManager(doc); }
        public int UsePageSetup { get { return doc.UsePageSetup; } set { doc.UsePageSetup = value; } }
        public PageSetup AppPageSetup { get { return doc.App.AppPageSetup; } }

        // pageArray: Nothing (all pages), one page number, or from/to pairs.
        public void PrintOut2(object pageArray, int copies, bool collate, string printer, string printToFileName)
        {
            List<int[]> ranges = null;
            var arr = pageArray as Array;
            if (arr != null)
            {
                ranges = new List<int[]>();
                var pages = arr.Cast<object>().Select(Convert.ToInt32).ToArray();
                for (int i = 0; i + 1 < pages.Length; i += 2) ranges.Add(new[] { pages[i], pages[i + 1] });
            }
            else if (pageArray != null)
            {
                int p = Convert.ToInt32(pageArray);
                ranges = new List<int[]> { new[] { p, p } };
            }
            // Nothing is sent to a printer, unlike the real PrintOut2. Printing only writes a text
            // report to printToFileName, or a single line to the console when no file is named.
            Printing.Print(doc, ranges, copies, collate, printer, printToFileName, 0);
        }
    }

    // Custom properties are kept per document; the configuration name is not used.
    public class SwCustomPropertyManager : CustomPropertyManager
    {
        readonly SwDocument doc;
        public SwCustomPropertyManager(SwDocument doc) { this.doc = doc; }

        public int GetAll(ref object names, ref object types, ref object values)
        {
            names = doc.Properties.Select(p => p.Name).ToArray();
            types = doc.Properties.Select(p => p.Type).ToArray();
            values = doc.Properties.Select(p => p.Value).ToArray();
            return doc.Properties.Count;
        }

        public object GetNames() { return doc.Properties.Count == 0 ? null : doc.Properties.Select(p => p.Name).ToArray(); }

        public string Get(string name)
        {
            var p = doc.FindProperty(name);
            return p == null ? "" : p.Value;
        }

        public void Set(string name, string value)
        {
            var p = doc.FindProperty(name);
            if (p == null || p.Value == value) return;
            p.Value = value;
            doc.Dirty = true;
        }

        // 1 added, 0 a property of that name exists already.
        public int Add2(string name, int type, string value)
        {
            if (doc.FindProperty(name) != null) return 0;
            doc.Properties.Add(new SwProperty { Name = name, Type = type, Value = value ?? "" });
            doc.Dirty = true;
            return 1;
        }
    }

    public class SwPageSetup : PageSetup
    {
        public int Resolution { get; set; } = 300;
        public bool DraftQuality { get; set; }
        public int GetResolution() { return Resolution; }
        public void SetResolution(bool useDraftQuality, int dpi) { DraftQuality = useDraftQuality; Resolution = dpi; }
        public int PrinterPaperSize { get; set; } = 9;
        public int PrinterPaperLength { get; set; } = 2970;
        public int PrinterPaperWidth { get; set; } = 2100;
        public double Scale2 { get; set; } = 100;
        public bool ScaleToFit { get; set; }
        public int Orientation { get; set; } = 2;
        public int PrinterPaperSource { get; set; } = 15;
        public string LeftHeader { get; set; } = "";
        public string CenterHeader { get; set; } = "";
        public string RightHeader { get; set; } = "";
        public string LeftFooter { get; set; } = "";
        public string CenterFooter { get; set; } = "";
        public string RightFooter { get; set; } = "";
    }

    public class SwModelViewManager : ModelViewManager
    {
        readonly SwDocument doc;
        public SwModelViewManager(SwDocument doc) { this.doc = doc; }

        // Creates the .NET type whose full name is the ProgID, as CreateObject would, and keeps it as the document's pane.
        public object CreateFeatureMgrControl2(string bitmapFile, string progId, string license, string tooltip, int whichPane)
        {
            Type type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(progId, false)).FirstOrDefault(t => t != null);
            if (type == null) return null;
            doc.Pane = Activator.CreateInstance(type);
            return new SwFeatMgrView(doc.Pane);
        }
    }

    public class SwFeatMgrView : FeatMgrView
    {
        readonly object control;
        public SwFeatMgrView(object control) { this.control = control; }
        public object GetControl() { return control; }
    }

    public class SwDwfPublisher : DWFPublisherImp
    {
        readonly SwApplication app;
        public string Document { get; private set; }
        public string Target { get; private set; }
        public SwDwfPublisher(SwApplication app) { this.app = app; }

        public int DWFPublishEnable { get { return 1; } }
        public void DWFinitializeAPI(string document, string target) { Document = document; Target = target; }

        // Writes a plain text file at the target naming the document and what it holds.
        public void DWFPublish()
        {
            if (string.IsNullOrEmpty(Document) || string.IsNullOrEmpty(Target)) return;
            var doc = app.Find(Document);
            if (doc == null)
            {
                if (!File.Exists(Document)) return;
                doc = SwDocument.Create(app, Document);
                if (doc == null) return;
                doc.Read();
            }
            var sb = new StringBuilder();
            sb.Append("DWF of ").Append(doc.Path).Append(" (").Append(SwDocument.TypeName(doc.DocType)).Append(")\n");
            foreach (var c in doc.Components)
                sb.Append("component ").Append(c.Name).Append(' ').Append(c.Path).Append(c.Suppressed ? " suppressed" : "").Append(c.Excluded ? " excluded" : "").Append('\n');
            foreach (var b in doc.BaseParts) sb.Append("basepart ").Append(b).Append('\n');
            foreach (var s in doc.Sheets) sb.Append("sheet ").Append(s.Name).Append('\n');
            File.WriteAllText(Target, sb.ToString());
            Console.WriteLine("DWF published: " + Target);
        }
    }

    // Print files: plain text naming document, printer, copies, collate and each printed page.
    internal static class Printing
    {
        static readonly string[] PaperNames = { "Asize", "AsizeVertical", "Bsize", "Csize", "Dsize", "Esize", "A4size", "A4sizeVertical", "A3size", "A2size", "A1size", "A0size", "UserDefined" };

        // ranges: 1-based from/to page pairs, null for all pages. A file printed again in the same print job is appended to.
        internal static void Print(SwDocument doc, List<int[]> ranges, int copies, bool collate, string printer, string file, double scale)
        {
            int pageCount = doc.DocType == 3 ? doc.Sheets.Count : 1;
            var pages = Enumerable.Range(1, pageCount).Where(p => ranges == null || ranges.Any(r => p >= r[0] && p <= r[1])).ToList();
            string rangeText = ranges == null ? "all" : string.Join(",", ranges.Select(r => r[0] == r[1] ? r[0].ToString() : r[0] + "-" + r[1]));
            var sb = new StringBuilder();
            sb.Append("print of ").Append(doc.Path).Append(" (").Append(SwDocument.TypeName(doc.DocType)).Append(")\n");
            sb.Append("printer: ").Append(printer).Append("\ncopies: ").Append(copies).Append("\ncollate: ").Append(collate).Append("\npages: ").Append(rangeText).Append('\n');
            foreach (int page in pages)
            {
                SwSheet sheet = doc.DocType == 3 ? doc.Sheets[page - 1] : null;
                SwPageSetup ps;
                string source;
                if (doc.UsePageSetup == 1) { ps = doc.App.AppPageSetup; source = "application"; }
                else if (doc.UsePageSetup == 3 && sheet != null) { ps = sheet.SheetPageSetup; source = "sheet"; }
                else { ps = doc.DocPageSetup; source = "document"; }
                double printScale = scale > 0 ? scale : ps.Scale2;
                if (sheet != null)
                    sb.Append("sheet ").Append(page).Append(' ').Append(sheet.Name).Append(": paper ").Append(PaperNames[sheet.PaperSize]);
                else
                    sb.Append("page ").Append(page).Append(':');
                sb.Append(", printer paper ").Append(ps.PrinterPaperSize).Append(", orientation ").Append(ps.Orientation == 1 ? "portrait" : "landscape")
                  .Append(", scale ").Append(ps.ScaleToFit ? "to fit" : printScale.ToString(System.Globalization.CultureInfo.InvariantCulture))
                  .Append(", resolution ").Append(ps.Resolution).Append(", page setup ").Append(source)
                  .Append(", header \"").Append(ps.LeftHeader).Append('|').Append(ps.CenterHeader).Append('|').Append(ps.RightHeader)
                  .Append("\", footer \"").Append(ps.LeftFooter).Append('|').Append(ps.CenterFooter).Append('|').Append(ps.RightFooter).Append("\"\n");
                if (sheet != null)
                    foreach (var v in sheet.Views)
                        sb.Append("  view ").Append(v.Name).Append(" of ").Append(v.ModelPath).Append(", display mode ").Append(v.DisplayMode).Append('\n');
            }
            if (string.IsNullOrEmpty(file))
            {
                Console.WriteLine("printed " + doc.Title + " pages " + rangeText + " on printer " + printer);
                return;
            }
            if (doc.App.PrintJobFiles.Add(file.ToLowerInvariant()))
                File.WriteAllText(file, sb.ToString());
            else
                File.AppendAllText(file, sb.ToString());
            Console.WriteLine("printed " + doc.Title + " pages " + rangeText + " to " + file);
        }
    }
}
