// Stand-in for the CAD program's host: loads the add-in like the CAD program does and runs typed commands against it.
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;

namespace SwHost
{
    public class Host
    {
        const string Help =
@"commands:
  new part|assembly|drawing PATH   create a new document file (written at once) and open it
  open PATH [readonly]             open a document
  activate PATH                    make an open document the active one
  close [PATH]                     close the active or the named document
  save                             save the active document
  saveas PATH                      save the active document under a new path
  docs                             list the open documents
  menus                            the add-in's menu for the active document's type
  menu ITEM                        click a menu item (by its text)
  toolbar                          the add-in's toolbar commands
  button N                         click toolbar command N (1-based)
  add PATH                         add a component to the active assembly
  delete NAME                      delete a component (feature, view) of the active document
  suppress NAME                    suppress a component of the active assembly
  modify                           change the active document
  property NAME VALUE              set a custom property of the active document
  pane                             the active document's pane tree
  pane-menu NODE ITEM              click ITEM in the context menu of the pane node NODE
  show                             show the pane in a window (closed by the next command)
  dwf on|off                       load or unload the DWF publisher
  help                             this text
  quit                             unload the add-in and stop";

        readonly string addinPath;
        /// <summary>
        /// Every add-in gets cookie 1 here, while the CAD program assigns each add-in its own. The
        /// same number goes to ConnectToSW and is what the SldWorks menu and toolbar calls take.
        /// </summary>
        readonly int cookie = 1;
        bool echo;
        Form shown;

        public Host(string addinPath = null)
        {
            this.addinPath = addinPath ?? Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "JalranixPDMCADSolidWorksAddIn.dll");
            App = new SwApplication();
        }

        public SwApplication App { get; private set; }
        public object AddIn { get; private set; }

        public bool DwfPublisherLoaded
        {
            get { return App.DwfPublisherLoaded; }
            set { App.DwfPublisherLoaded = value; }
        }

        public bool Load()
        {
            // The CAD program creates add-ins registered as COM classes. This host instead loads
            // the file by path, takes the first exported concrete class derived from SwAddin, and
            // invokes ConnectToSW by reflection, casting the result to bool.
            var asm = Assembly.LoadFrom(addinPath);
            Type type = asm.GetExportedTypes().FirstOrDefault(t => t.IsClass && !t.IsAbstract && typeof(SWPublished.SwAddin).IsAssignableFrom(t));
            if (type == null) throw new InvalidOperationException("no add-in class in " + addinPath);
            AddIn = Activator.CreateInstance(type);
            return (bool)type.GetMethod("ConnectToSW").Invoke(AddIn, new object[] { App, cookie });
        }

        public void Unload()
        {
            CloseShown();
            // DisconnectFromSW is invoked by reflection as well. AddIn is cleared afterwards, so a
            // second Unload does nothing.
            if (AddIn != null) AddIn.GetType().GetMethod("DisconnectFromSW").Invoke(AddIn, null);
            AddIn = null;
        }

        [STAThread]
        public static int Main(string[] args)
        {
            var host = new Host();
            host.echo = true;
            host.DwfPublisherLoaded = !args.Contains("--no-dwf");
            Console.WriteLine(host.Load() ? "add-in loaded" : "add-in did not load");
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
                host.Execute(line);
            host.Unload();
            Console.WriteLine("add-in unloaded");
            return 0;
        }

        // Runs one command and returns what it (and the add-in) printed meanwhile.
        public string Execute(string line)
        {
            CloseShown();
            App.PrintJobFiles.Clear();
            var captured = new StringWriter();
            TextWriter console = Console.Out;
            // With echo on (only Main sets it), a Tee copies the captured text to the real console
            // as well. The finally block restores the original writer even when Run throws.
            Console.SetOut(echo ? (TextWriter)new Tee(captured, console) : captured);
            try
            {
                Run(line.Trim());
            }
            catch (Exception e)
            {
                Console.WriteLine("error: " + e.Message);
            }
            finally
            {
                Console.Out.Flush();
                Console.SetOut(console);
            }
            return captured.ToString().TrimEnd('\r', '\n');
        }

        void Run(string line)
        {
            if (line == "") return;
            int sp = line.IndexOf(' ');
            string cmd = (sp < 0 ? line : line.Substring(0, sp)).ToLowerInvariant();
            string arg = sp < 0 ? "" : line.Substring(sp + 1).Trim();
            SwDocument doc = App.Active;
            int errors = 0;
            switch (cmd)
            {
                case "help":
                    Console.WriteLine(Help);
                    break;
                case "new":
                    {
                        string[] f = arg.Split(new[] { ' ' }, 2);
                        int type = Array.IndexOf(new[] { "", "part", "assembly", "drawing" }, f[0].ToLowerInvariant());
                        if (type < 1 || f.Length < 2) { Console.WriteLine("usage: new part|assembly|drawing PATH"); break; }
                        var created = App.New(type, f[1].Trim());
                        Console.WriteLine(created == null ? "cannot create " + f[1].Trim() : "created " + SwDocument.TypeName(type) + " " + created.Path);
                        break;
                    }
                case "open":
                    {
                        bool ro = arg.EndsWith(" readonly", StringComparison.OrdinalIgnoreCase);
                        string path = ro ? arg.Substring(0, arg.Length - 9).Trim() : arg;
                        var opened = App.Open(path, ro, true, ref errors);
                        Console.WriteLine(opened == null ? "cannot open " + path + " (error " + errors + ")" : "opened " + Describe(opened));
                        break;
                    }
                case "activate":
                    {
                        var d = App.ActivateDoc2(arg, true, ref errors) as SwDocument;
                        Console.WriteLine(d == null ? "not open: " + arg : "active: " + d.Path);
                        break;
                    }
                case "close":
                    {
                        string name = arg != "" ? arg : doc != null ? doc.Path : "";
                        string result = App.Close(name);
                        Console.WriteLine(result == null ? "not open: " + name : result + " " + name);
                        break;
                    }
                case "save":
                    {
                        if (NoDoc(doc)) break;
                        int warnings = 0;
                        bool ok = doc.Save3(1, ref errors, ref warnings);
                        Console.WriteLine(ok ? "saved " + doc.Path : "save failed (error " + errors + (doc.ReadOnly ? ", read-only" : "") + ")");
                        break;
                    }
                case "saveas":
                    {
                        if (NoDoc(doc)) break;
                        if (SwDocument.TypeOfPath(arg) != doc.DocType || (App.Find(arg) != null && App.Find(arg) != doc)) { Console.WriteLine("cannot save as " + arg); break; }
                        bool ro = doc.ReadOnly;
                        doc.ReadOnly = false;
                        errors = doc.SaveTo(arg);
                        if (errors != 0) { doc.ReadOnly = ro; Console.WriteLine("save as failed (error " + errors + ")"); break; }
                        doc.Path = arg;
                        Console.WriteLine("saved as " + arg);
                        // Only a successful save-as raises FileSavePostNotify, with save type 2,
                        // which is swFileSaveAs in SwConst. After a successful save-as the
                        // document stays writable, even if it was read-only before.
                        doc.RaiseSavePost(2, arg);
                        break;
                    }
                case "docs":
                    if (App.Documents.Count == 0) Console.WriteLine("no documents");
                    foreach (var d in App.Documents.ToList()) Console.WriteLine(Describe(d));
                    break;
                case "menus":
                    {
                        var menu = ActiveMenu();
                        if (menu == null) { Console.WriteLine("no menu"); break; }
                        Console.WriteLine(menu.Name + ":");
                        foreach (var item in menu.Items.ToList())
                            Console.WriteLine(item.IsSeparator ? "----" : item.Text + (App.IsEnabled(item.Enable) ? " [enabled]" : " [disabled]"));
                        break;
                    }
                case "menu":
                    {
                        var menu = ActiveMenu();
                        var item = menu == null ? null : menu.Items.FirstOrDefault(i => !i.IsSeparator && i.Text.Equals(arg, StringComparison.OrdinalIgnoreCase));
                        if (item == null) { Console.WriteLine("no menu item " + arg); break; }
                        Click(item.Text, item.Callback, item.Enable);
                        break;
                    }
                case "toolbar":
                    foreach (var tb in App.Toolbars.ToList())
                    {
                        Console.WriteLine(tb.Title + ":");
                        int n = 1;
                        foreach (var c in tb.Commands.ToList())
                            Console.WriteLine(n++ + " " + c.Tooltip + (App.IsEnabled(c.Enable) ? " [enabled]" : " [disabled]"));
                    }
                    if (App.Toolbars.Count == 0) Console.WriteLine("no toolbar");
                    break;
                case "button":
                    {
                        int n;
                        var commands = App.Toolbars.SelectMany(t => t.Commands).ToList();
                        if (!int.TryParse(arg, out n) || n < 1 || n > commands.Count) { Console.WriteLine("no button " + arg); break; }
                        Click(commands[n - 1].Tooltip, commands[n - 1].Callback, commands[n - 1].Enable);
                        break;
                    }
                case "add":
                    {
                        var asm = doc as SwAssembly;
                        if (asm == null) { Console.WriteLine("no active assembly"); break; }
                        var comp = asm.AddComponent2(arg, 0, 0, 0) as SwComponent;
                        Console.WriteLine(comp == null ? "cannot add " + arg : "added " + comp.Name2 + " to " + asm.Title);
                        break;
                    }
                case "delete":
                    if (NoDoc(doc)) break;
                    Console.WriteLine(Delete(doc, arg) ? "deleted " + arg + " from " + doc.Title : "no item " + arg);
                    break;
                case "suppress":
                    {
                        var asm = doc as SwAssembly;
                        var entry = asm == null ? null : asm.Components.FirstOrDefault(c => c.Name.Equals(arg, StringComparison.OrdinalIgnoreCase));
                        if (entry == null) { Console.WriteLine("no component " + arg); break; }
                        if (entry.Suppressed) { Console.WriteLine(arg + " is suppressed already"); break; }
                        object model = App.Find(entry.Path);
                        entry.Suppressed = true;
                        asm.Dirty = true;
                        Console.WriteLine("suppressed " + entry.Name);
                        // The new state 0 is swComponentSuppressed in SwConst. The old state is
                        // always passed as 2, whereas the CAD program reports the component's
                        // actual previous state.
                        asm.RaiseStateChange(model, entry.Name, 2, 0);
                        App.Cleanup();
                        break;
                    }
                case "modify":
                    if (NoDoc(doc)) break;
                    doc.Dirty = true;
                    Console.WriteLine("modified " + doc.Title);
                    doc.RaiseModify();
                    break;
                case "property":
                    {
                        if (NoDoc(doc)) break;
                        string[] f = arg.Split(new[] { ' ' }, 2);
                        if (f[0] == "") { Console.WriteLine("usage: property NAME VALUE"); break; }
                        string value = f.Length > 1 ? f[1] : "";
                        var p = doc.FindProperty(f[0]);
                        // Type 30 is swCustomInfoText in SwConst, so every property added here is
                        // text.
                        if (p == null) doc.Properties.Add(new SwProperty { Name = f[0], Type = 30, Value = value });
                        else p.Value = value;
                        doc.Dirty = true;
                        Console.WriteLine("property " + f[0] + " = " + value);
                        doc.RaiseModify();
                        break;
                    }
                case "pane":
                    {
                        var tree = Tree(doc);
                        if (tree == null) { Console.WriteLine("no pane"); break; }
                        PrintNodes(tree.Nodes, 0);
                        break;
                    }
                case "pane-menu":
                    PaneMenu(doc, arg);
                    break;
                case "show":
                    {
                        var pane = doc == null ? null : doc.Pane as Control;
                        if (pane == null) { Console.WriteLine("no pane"); break; }
                        shown = new Form { Text = doc.Title, Width = 320, Height = 480 };
                        pane.Dock = DockStyle.Fill;
                        shown.Controls.Add(pane);
                        shown.Show();
                        // The CAD program shows this control in its own FeatureManager pane; here
                        // it is docked in a bare Form. Twenty rounds of DoEvents with 25 ms sleeps
                        // give the form about half a second to lay out and paint.
                        for (int i = 0; i < 20; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(25); }
                        Console.WriteLine("showing the pane of " + doc.Title);
                        break;
                    }
                case "dwf":
                    if (arg == "on" || arg == "off") DwfPublisherLoaded = arg == "on";
                    Console.WriteLine("DWF publisher " + (DwfPublisherLoaded ? "loaded" : "not loaded"));
                    break;
                default:
                    Console.WriteLine("unknown command: " + cmd + " (try help)");
                    break;
            }
        }

        static string Describe(SwDocument d)
        {
            return d.Path + "  " + SwDocument.TypeName(d.DocType) + (d.Active ? " active" : "") + (d.ReadOnly ? " read-only" : "")
                + (d.Dirty ? " dirty" : "") + (d.IsVisible ? "" : " hidden");
        }

        static bool NoDoc(SwDocument doc)
        {
            if (doc == null) Console.WriteLine("no active document");
            return doc == null;
        }

        SwMenu ActiveMenu()
        {
            int type = App.Active == null ? 0 : App.Active.DocType;
            return App.Menus.FirstOrDefault(m => m.DocType == type);
        }

        void Click(string text, string callback, string enable)
        {
            if (!App.IsEnabled(enable)) { Console.WriteLine(text + " is disabled"); return; }
            Console.WriteLine("clicked " + text);
            App.Call(callback);
        }

        bool Delete(SwDocument doc, string name)
        {
            var entry = doc.Components.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (entry != null) doc.Components.Remove(entry);
            else if (doc.BaseParts.RemoveAll(b => SwDocument.ShortName(b).Equals(name, StringComparison.OrdinalIgnoreCase)) == 0)
            {
                var sheet = doc.Sheets.FirstOrDefault(s => s.Views.Any(v => v.Name.Equals(name, StringComparison.OrdinalIgnoreCase)));
                if (sheet == null) return false;
                sheet.Views.RemoveAll(v => v.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            }
            doc.Dirty = true;
            // Entity type 2 (swNotifyComponent in SwConst) is sent whether a component, a base
            // part or a drawing view was removed. The CAD program reports drawing views with their
            // own entity type.
            doc.RaiseDeleteItem(2, name);
            App.Cleanup();
            return true;
        }

        static TreeView Tree(SwDocument doc)
        {
            var pane = doc == null ? null : doc.Pane as Control;
            return pane == null ? null : FindTree(pane);
        }

        static TreeView FindTree(Control c)
        {
            if (c is TreeView) return (TreeView)c;
            foreach (Control child in c.Controls)
            {
                var t = FindTree(child);
                if (t != null) return t;
            }
            return null;
        }

        static void PrintNodes(TreeNodeCollection nodes, int level)
        {
            foreach (TreeNode n in nodes)
            {
                Console.WriteLine(new string(' ', level * 2) + n.Text + "  (" + n.ToolTipText + ")");
                PrintNodes(n.Nodes, level + 1);
            }
        }

        static TreeNode FindNode(TreeNodeCollection nodes, string text)
        {
            foreach (TreeNode n in nodes)
            {
                string t = n.Text.EndsWith(" *") ? n.Text.Substring(0, n.Text.Length - 2) : n.Text;
                if (t.Equals(text, StringComparison.OrdinalIgnoreCase)) return n;
                var found = FindNode(n.Nodes, text);
                if (found != null) return found;
            }
            return null;
        }

        // Selects the node, opens its context menu as a right click does (the Opening event), and clicks the item.
        void PaneMenu(SwDocument doc, string arg)
        {
            var tree = Tree(doc);
            if (tree == null) { Console.WriteLine("no pane"); return; }
            string[] f = arg.Split(new[] { ' ' }, 2);
            var node = FindNode(tree.Nodes, f[0]);
            if (node == null || f.Length < 2) { Console.WriteLine("no node " + f[0]); return; }
            tree.SelectedNode = node;
            var strip = node.ContextMenuStrip;
            if (strip == null) { Console.WriteLine("node " + f[0] + " has no context menu"); return; }
            // A right click raises the strip's Opening event before the menu appears. Invoking the
            // protected OnOpening by reflection reproduces that, so Opening handlers that fill or
            // enable items run before the item is looked up.
            typeof(ToolStripDropDown).GetMethod("OnOpening", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(strip, new object[] { new CancelEventArgs() });
            var item = strip.Items.OfType<ToolStripMenuItem>().FirstOrDefault(i => i.Text.Equals(f[1].Trim(), StringComparison.OrdinalIgnoreCase));
            if (item == null)
            {
                Console.WriteLine("no menu item " + f[1].Trim() + " on " + f[0] + " (items: " + string.Join(", ", strip.Items.OfType<ToolStripMenuItem>().Select(i => i.Text)) + ")");
                return;
            }
            if (!item.Enabled) { Console.WriteLine(item.Text + " is disabled"); return; }
            Console.WriteLine("clicked " + item.Text + " on " + f[0]);
            item.PerformClick();
        }

        void CloseShown()
        {
            if (shown == null) return;
            // Form.Dispose also disposes the controls it holds, so the pane control is removed
            // first to keep it usable after the form is gone.
            shown.Controls.Clear();
            shown.Close();
            shown.Dispose();
            shown = null;
        }

        // Writes to the capture and, when run from the command line, to the console as well.
        class Tee : TextWriter
        {
            readonly TextWriter a, b;
            public Tee(TextWriter a, TextWriter b) { this.a = a; this.b = b; }
            public override Encoding Encoding { get { return b.Encoding; } }
            public override void Write(char value) { a.Write(value); b.Write(value); }
            public override void Write(string value) { a.Write(value); b.Write(value); }
            public override void Flush() { a.Flush(); b.Flush(); }
        }
    }
}
