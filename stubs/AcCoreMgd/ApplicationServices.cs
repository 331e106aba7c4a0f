// Stand-in for the CAD host's core application API (Autodesk.AutoCAD.ApplicationServices(.Core), EditorInput,
// Runtime attributes): a host with no screen, its documents, system variables, settings and recent files held in
// memory. Commands sent to a document are queued on its command line for the host to run; the host tells a
// document's command reactors of the commands it runs there, and the documents' reactors of a document opened or
// made active.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.Runtime
{
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    [Flags]
    public enum CommandFlags { Modal = 0, Transparent = 1, UsePickSet = 2, Redraw = 4, NoHistory = 8, Session = 0x200000 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public CommandMethodAttribute(string globalName, CommandFlags flags) : this(globalName) { Flags = flags; }
        public string GlobalName { get; private set; }
        public CommandFlags Flags { get; private set; }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>A window of the host (the main window, a drawing window).</summary>
    public class Window
    {
        public IntPtr Handle { get; set; }
        public System.Windows.Size DeviceIndependentSize { get; set; }
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Modeless = 5027, Other = -5012, OK = 5100, Keyword = -5005, Cancel = -5002, Error = -5001 }

    public class SelectionSet
    {
        private readonly ObjectId[] _ids;
        internal SelectionSet(ObjectId[] ids) { _ids = ids; }
        public int Count { get { return _ids.Length; } }
        public ObjectId[] GetObjectIds() { return (ObjectId[])_ids.Clone(); }
    }

    public class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value) { Status = status; Value = value; }
        public PromptStatus Status { get; private set; }
        public SelectionSet Value { get; private set; }
    }

    /// <summary>The document's editor: its pick-first selection.</summary>
    public class Editor
    {
        private ObjectId[] _implied = new ObjectId[0];

        public PromptSelectionResult SelectImplied()
        {
            return _implied.Length == 0
                ? new PromptSelectionResult(PromptStatus.Error, null)
                : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(_implied));
        }

        public void SetImpliedSelection(ObjectId[] selectedObjects) { _implied = (ObjectId[])selectedObjects.Clone(); }

        /// <summary>The user's selection: with no user here, the pick-first selection.</summary>
        public PromptSelectionResult GetSelection() { return SelectImplied(); }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    using Autodesk.AutoCAD.Windows;

    public class CommandEventArgs : EventArgs
    {
        public CommandEventArgs(string globalCommandName) { GlobalCommandName = globalCommandName; }
        public string GlobalCommandName { get; private set; }
    }

    public delegate void CommandEventHandler(object sender, CommandEventArgs e);

    public class DocumentCollectionEventArgs : EventArgs
    {
        public DocumentCollectionEventArgs(Document document) { Document = document; }
        public Document Document { get; private set; }
    }

    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

    public class Document : IDisposable
    {
        public Document(string name) : this(name, new Database { Filename = name }) { }

        public Document(string name, Database database)
        {
            Name = name;
            Database = database;
            Editor = new Editor();
            Window = new Window();
            CommandLine = new List<string>();
        }

        public string Name { get; private set; }
        public Database Database { get; private set; }
        public Editor Editor { get; private set; }
        public Window Window { get; private set; }
        public bool IsReadOnly { get; set; }
        public bool IsActive { get { return Core.Application.DocumentManager.MdiActiveDocument == this; } }
        public int LockCount { get; private set; }

        /// <summary>Locks the document for changes from outside a command, until the lock is disposed.</summary>
        public IDisposable LockDocument() { LockCount++; return new DocumentLock(this); }

        private class DocumentLock : IDisposable
        {
            private Document _doc;
            public DocumentLock(Document doc) { _doc = doc; }
            public void Dispose() { if (_doc != null) { _doc.LockCount--; _doc = null; } }
        }
        public bool IsNamedDrawing { get { return !string.IsNullOrEmpty(System.IO.Path.GetDirectoryName(Name ?? "")); } }

        /// <summary>Commands sent to the document, in order, for the host to run.</summary>
        public List<string> CommandLine { get; private set; }

        /// <summary>
        /// Only queues the text in CommandLine, and the three flags change nothing; AutoCAD runs a
        /// string sent this way once it is idle.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand)
        {
            CommandLine.Add(command);
        }

        public event CommandEventHandler CommandWillStart;
        public event CommandEventHandler CommandEnded;

        /// <summary>The host starts and ends a command in the document: its command reactors hear of it.</summary>
        public void RaiseCommandWillStart(string globalCommandName) { if (CommandWillStart != null) CommandWillStart(this, new CommandEventArgs(globalCommandName)); }
        public void RaiseCommandEnded(string globalCommandName) { if (CommandEnded != null) CommandEnded(this, new CommandEventArgs(globalCommandName)); }

        /// <summary>A blank image of the drawing view: the stand-in draws nothing.</summary>
        public System.Drawing.Bitmap CapturePreviewImage(uint width, uint height)
        {
            return new System.Drawing.Bitmap((int)Math.Max(1, width), (int)Math.Max(1, height));
        }

        public void Dispose() { }
    }

    public class DocumentCollection : IEnumerable
    {
        private readonly List<Document> _documents = new List<Document>();
        private Document _active;
        public Document CurrentDocument { get { return MdiActiveDocument; } set { MdiActiveDocument = value; } }
        public int Count { get { return _documents.Count; } }
        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentActivated;

        /// <summary>The active drawing; another one made active (the user switches to it) is told as activated.</summary>
        public Document MdiActiveDocument
        {
            get { return _active; }
            set
            {
                bool switched = value != null && value != _active;
                _active = value;
                if (switched && DocumentActivated != null) DocumentActivated(this, new DocumentCollectionEventArgs(value));
            }
        }

        /// <summary>Adds a document, as the host does when it opens one, and makes it the active one.</summary>
        public Document Add(Document document)
        {
            _documents.Add(document);
            if (DocumentCreated != null) DocumentCreated(this, new DocumentCollectionEventArgs(document));
            MdiActiveDocument = document;
            return document;
        }

        public IEnumerator GetEnumerator() { return _documents.ToList().GetEnumerator(); }
    }

    public class RecentDocument
    {
        public RecentDocument(string path) { Path = path; }
        public string Path { get; private set; }
    }

    public interface IConfigurationSection
    {
        object ReadProperty(string name, object defaultValue);
        void WriteProperty(string name, object value);
    }

    /// <summary>The host's user settings, held in memory.</summary>
    public class UserConfigurationManager
    {
        private class Section : IConfigurationSection
        {
            private readonly Dictionary<string, object> _values = new Dictionary<string, object>();
            public object ReadProperty(string name, object defaultValue) { object v; return _values.TryGetValue(name, out v) ? v : defaultValue; }
            public void WriteProperty(string name, object value) { _values[name] = value; }
        }

        private readonly Section _global = new Section();
        public IConfigurationSection OpenGlobalSection() { return _global; }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        static readonly Dictionary<string, object> s_variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        static readonly DocumentCollection s_documents = new DocumentCollection();
        static readonly UserConfigurationManager s_configuration = new UserConfigurationManager();
        static readonly List<RecentDocument> s_recent = new List<RecentDocument>();
        static readonly Autodesk.AutoCAD.Windows.Window s_mainWindow = new Autodesk.AutoCAD.Windows.Window();

        public static DocumentCollection DocumentManager { get { return s_documents; } }
        public static UserConfigurationManager UserConfigurationManager { get { return s_configuration; } }
        public static List<RecentDocument> RecentDocuments { get { return s_recent; } }
        public static Autodesk.AutoCAD.Windows.Window MainWindow { get { return s_mainWindow; } }
        /// <summary>
        /// A fixed 24.3 here; AutoCAD gives the version of the running product.
        /// </summary>
        public static Version Version { get { return new Version(24, 3); } }
        /// <summary>
        /// An unknown name gives null here, where AutoCAD throws; no variable exists until
        /// SetSystemVariable, which takes any name and value, unlike AutoCAD, which rejects unknown
        /// or read-only variables and values of the wrong type.
        /// </summary>
        public static object GetSystemVariable(string name) { object v; return s_variables.TryGetValue(name, out v) ? v : null; }
        public static void SetSystemVariable(string name, object value) { s_variables[name] = value; }
        public static event EventHandler Idle;
        /// <summary>
        /// Idle is raised only through RaiseIdle here; AutoCAD raises it on its own whenever it
        /// goes idle.
        /// </summary>
        public static void RaiseIdle() { if (Idle != null) Idle(null, EventArgs.Empty); }
    }
}

namespace Autodesk.AutoCAD.PlottingServices { internal class NamespaceHolder { } }
namespace Autodesk.AutoCAD.Publishing { internal class NamespaceHolder { } }
