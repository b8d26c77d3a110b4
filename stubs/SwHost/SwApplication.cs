// Stand-in for the CAD program's application object: open documents, menus, toolbars, add-in callbacks and application events.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using SldWorks;

namespace SwHost
{
    public class SwMenuItem
    {
        public string Text;
        public string Callback;
        public string Enable;
        public string Hint;
        public string Bitmap;
        public bool IsSeparator { get { return Text == "" || Callback == "Separator"; } }
    }

    public class SwMenu
    {
        public int DocType;
        public string Name;
        public List<SwMenuItem> Items = new List<SwMenuItem>();
    }

    public class SwToolbarCommand
    {
        public int ImageIndex;
        public string Callback;
        public string Enable;
        public string Tooltip;
        public string Hint;
    }

    public class SwToolbar
    {
        public int Id;
        public string Title;
        public List<SwToolbarCommand> Commands = new List<SwToolbarCommand>();
    }

    public class SwApplication : SldWorks.SldWorks
    {
        public const string DwfPublisherClassId = "{AD39471D-8825-435B-BFDD-C177A32E5F83}";

        public List<SwDocument> Documents { get; } = new List<SwDocument>();
        public SwDocument Active { get; private set; }
        public List<SwMenu> Menus { get; } = new List<SwMenu>();
        public List<SwToolbar> Toolbars { get; } = new List<SwToolbar>();
        public object CallbackObject { get; private set; }
        public SwPageSetup AppPageSetup { get; } = new SwPageSetup();
        public bool DwfPublisherLoaded { get; set; } = true;
        public SwDwfPublisher DwfPublisher { get; }
        internal readonly HashSet<string> PrintJobFiles = new HashSet<string>();
        readonly List<SwDocument> recent = new List<SwDocument>();
        int nextToolbarId = 1;

        public SwApplication() { DwfPublisher = new SwDwfPublisher(this); }

        public event FileNewNotify2Handler FileNewNotify2;
        public event DocumentLoadNotifyHandler DocumentLoadNotify;
        public event FileOpenPostNotifyHandler FileOpenPostNotify;
        public event ActiveModelDocChangeNotifyHandler ActiveModelDocChangeNotify;

        public int HandlerCount
        {
            get { return new Delegate[] { FileNewNotify2, DocumentLoadNotify, FileOpenPostNotify, ActiveModelDocChangeNotify }.Sum(d => d == null ? 0 : d.GetInvocationList().Length); }
        }

        // Calls each handler in turn; a failing handler is reported and does not stop the others.
        internal static void Raise(Delegate handlers, params object[] args)
        {
            if (handlers == null) return;
            foreach (Delegate d in handlers.GetInvocationList())
            {
                try { d.DynamicInvoke(args); }
                catch (TargetInvocationException e) { Console.WriteLine("event handler " + d.Method.Name + " failed: " + e.InnerException.Message); }
            }
        }

        internal static bool IsReadOnlyFile(string path)
        {
            return File.Exists(path) && (File.GetAttributes(path) & FileAttributes.ReadOnly) != 0;
        }

        // ---- documents ----

        public SwDocument Find(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            return Documents.FirstOrDefault(d => d.Path.Equals(name, StringComparison.OrdinalIgnoreCase))
                ?? Documents.FirstOrDefault(d => d.Title.Equals(name, StringComparison.OrdinalIgnoreCase));
        }

        // Opens a document from its file (or returns it when open). Its references are loaded as hidden documents first.
        internal SwDocument Open(string path, bool readOnly, bool visible, ref int errors)
        {
            errors = 0;
            var doc = Find(path);
            if (doc != null)
            {
                if (visible) Show(doc);
                return doc;
            }
            doc = SwDocument.Create(this, path);
            if (doc == null) { errors = 1; return null; }
            if (!File.Exists(path)) { errors = 2; return null; }
            doc.Read();
            doc.ReadOnly = readOnly || IsReadOnlyFile(path);
            Documents.Add(doc);
            LoadReferences(doc);
            Raise(DocumentLoadNotify, doc.Title, doc.Path);
            if (visible)
            {
                Raise(FileOpenPostNotify, doc.Path);
                Show(doc);
            }
            return doc;
        }

        internal void LoadReferences(SwDocument doc)
        {
            foreach (string r in doc.References())
            {
                int e = 0;
                if (Find(r) == null && File.Exists(r)) Open(r, false, false, ref e);
            }
        }

        internal SwDocument New(int type, string path)
        {
            var doc = SwDocument.Create(this, path);
            if (doc == null || doc.DocType != type || Find(path) != null || File.Exists(path)) return null;
            doc.Summary[6] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            doc.Write(path);
            Documents.Add(doc);
            Raise(FileNewNotify2, doc, type, "");
            Show(doc);
            return doc;
        }

        internal void Show(SwDocument doc)
        {
            doc.IsVisible = true;
            Activate(doc);
        }

        internal void Hide(SwDocument doc)
        {
            doc.IsVisible = false;
            if (Active != doc) return;
            Active = null;
            ActivateNext();
        }

        void Activate(SwDocument doc)
        {
            if (Active == doc) return;
            Active = doc;
            recent.Remove(doc);
            if (doc != null) recent.Insert(0, doc);
            Raise(ActiveModelDocChangeNotify);
        }

        bool IsReferenced(SwDocument doc)
        {
            return Documents.Any(d => d != doc && !d.Closing && d.References().Any(r => r.Equals(doc.Path, StringComparison.OrdinalIgnoreCase)));
        }

        // Closes a document; one still referenced by another open document only loses its window.
        // Returns "closed", "hidden" or null when there is nothing to close.
        internal string Close(string name)
        {
            var doc = Find(name);
            if (doc == null || doc.Closing) return null;
            bool wasActive = Active == doc;
            if (wasActive) Active = null;
            string result;
            if (IsReferenced(doc))
            {
                doc.IsVisible = false;
                result = "hidden";
            }
            else
            {
                doc.Closing = true;
                Documents.Remove(doc);
                recent.Remove(doc);
                doc.RaiseDestroy();
                result = "closed";
            }
            Cleanup();
            if (wasActive) ActivateNext();
            return result;
        }

        // After the active document went away: the most recently active visible document becomes active.
        void ActivateNext()
        {
            var next = recent.FirstOrDefault(d => d.IsVisible && Documents.Contains(d));
            if (Active != null && Active == next) return;
            Active = next;
            if (next != null)
            {
                recent.Remove(next);
                recent.Insert(0, next);
            }
            Raise(ActiveModelDocChangeNotify);
        }

        // Closes hidden documents that no open document refers to any more.
        internal void Cleanup()
        {
            SwDocument unused;
            while ((unused = Documents.FirstOrDefault(d => !d.IsVisible && !d.Closing && !IsReferenced(d))) != null)
            {
                unused.Closing = true;
                Documents.Remove(unused);
                recent.Remove(unused);
                unused.RaiseDestroy();
            }
        }

        // Flat name/path pairs of the documents the given one refers to (all levels when traverse).
        internal string[] Dependencies(SwDocument doc, bool traverse)
        {
            var result = new List<string>();
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            Collect(doc, traverse, result, seen);
            return result.ToArray();
        }

        void Collect(SwDocument doc, bool traverse, List<string> result, HashSet<string> seen)
        {
            foreach (string r in doc.References())
            {
                if (!seen.Add(r)) continue;
                result.Add(SwDocument.FileName(r));
                result.Add(r);
                if (!traverse) continue;
                var child = Find(r);
                if (child == null && File.Exists(r))
                {
                    child = SwDocument.Create(this, r);
                    if (child != null) child.Read();
                }
                if (child != null) Collect(child, true, result, seen);
            }
        }

        // ---- callbacks ----

        internal object Call(string method)
        {
            var m = CallbackObject == null ? null : CallbackObject.GetType().GetMethod(method, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
            if (m == null) throw new MissingMethodException("no callback " + method);
            try { return m.Invoke(CallbackObject, null); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        // An item without an enable method counts as enabled.
        public bool IsEnabled(string enableMethod)
        {
            return string.IsNullOrEmpty(enableMethod) || Convert.ToInt32(Call(enableMethod)) == 1;
        }

        // ---- SldWorks ----

        public bool SetAddinCallbackInfo(int moduleHandle, object callbackObj, int cookie)
        {
            // The module handle and cookie are ignored and a later call replaces the stored
            // object, so only the last registered add-in's callbacks can be reached; SOLIDWORKS
            // keeps the callback object for each add-in cookie.
            CallbackObject = callbackObj;
            return true;
        }

        public bool AddMenu(int docType, string menuName, int position)
        {
            // The position argument is ignored and a new menu always goes to the end of Menus,
            // unlike SOLIDWORKS, which places the menu at the given position.
            if (Menus.Any(m => m.DocType == docType && m.Name == menuName)) return true;
            Menus.Add(new SwMenu { DocType = docType, Name = menuName });
            return true;
        }

        public bool AddMenuItem3(SwConst.swDocumentTypes_e docType, int cookie, string menuItem, int position, string callbackName, string enableName, string hint, string bitmapFile)
        {
            int at = menuItem.IndexOf('@');
            string text = at < 0 ? menuItem : menuItem.Substring(0, at);
            string menuName = at < 0 ? "" : menuItem.Substring(at + 1);
            var menu = Menus.FirstOrDefault(m => m.DocType == (int)docType && m.Name == menuName);
            if (menu == null) return false;
            var item = new SwMenuItem { Text = text, Callback = callbackName, Enable = enableName, Hint = hint, Bitmap = bitmapFile };
            if (position < 0 || position >= menu.Items.Count) menu.Items.Add(item);
            else menu.Items.Insert(position, item);
            return true;
        }

        public bool RemoveMenu(int docType, string menuName, string menuItem)
        {
            return Menus.RemoveAll(m => m.DocType == docType && m.Name == menuName) > 0;
        }

        public int AddToolbar4(int cookie, string title, string smallBitmap, string largeBitmap, int menuPosition, int docTypes)
        {
            // The bitmaps, menu position and document types are dropped and only the title is
            // kept, under an id counted up from 1; SOLIDWORKS uses them to draw the toolbar and to
            // show it for the given document types.
            var tb = new SwToolbar { Id = nextToolbarId++, Title = title };
            Toolbars.Add(tb);
            return tb.Id;
        }

        public bool AddToolbarCommand2(int cookie, int toolbarId, int imageIndex, string callbackName, string enableName, string tooltip, string hint)
        {
            var tb = Toolbars.FirstOrDefault(t => t.Id == toolbarId);
            if (tb == null) return false;
            tb.Commands.Add(new SwToolbarCommand { ImageIndex = imageIndex, Callback = callbackName, Enable = enableName, Tooltip = tooltip, Hint = hint });
            return true;
        }

        public bool RemoveToolbar2(int cookie, int toolbarId)
        {
            return Toolbars.RemoveAll(t => t.Id == toolbarId) > 0;
        }

        public object OpenDoc6(string file, int type, int options, string configuration, ref int errors, ref int warnings)
        {
            warnings = 0;
            // Of the options only the read-only bit (2) is used, and type and configuration are
            // ignored, so the document type comes from the file extension; SOLIDWORKS opens the
            // named configuration.
            return Open(file, (options & 2) != 0, true, ref errors);
        }

        public object GetOpenDocumentByName(string file) { return Find(file); }
        public object GetFirstDocument() { return Documents.FirstOrDefault(); }
        public object ActiveDoc { get { return Active; } }

        public object ActivateDoc2(string name, bool silent, ref int errors)
        {
            var doc = Find(name);
            errors = doc == null ? 1 : 0;
            if (doc != null) Show(doc);
            return doc;
        }

        /// <summary>
        /// A fixed revision string; SOLIDWORKS returns the revision of the running program.
        /// </summary>
        public string RevisionNumber() { return "1.0.0"; }

        public object GetAddInObject(string clsid)
        {
            // Only the DWF publisher's class id gives an object, and only while DwfPublisherLoaded
            // is set; SOLIDWORKS returns the object of any loaded add-in with the given class id.
            return DwfPublisherLoaded && string.Equals(clsid, DwfPublisherClassId, StringComparison.OrdinalIgnoreCase) ? DwfPublisher : null;
        }

        public void CloseDoc(string name) { Close(name); }
        public void QuitDoc(string name) { Close(name); }

        // Reads the file (or the open document) without opening it.
        public object GetDocumentDependencies2(string file, bool traverse, bool searchFlag, bool addReadOnlyInfo)
        {
            var doc = Find(file);
            if (doc == null)
            {
                if (!File.Exists(file)) return null;
                doc = SwDocument.Create(this, file);
                if (doc == null) return null;
                doc.Read();
            }
            return Dependencies(doc, traverse);
        }

        // Runs nothing: reports the call and answers whether the macro file exists.
        public bool RunMacro(string file, string moduleName, string procedureName)
        {
            bool found = !string.IsNullOrEmpty(file) && File.Exists(file);
            Console.WriteLine((found ? "ran macro " : "macro not found: ") + file + " " + moduleName + "." + procedureName);
            return found;
        }
    }
}
