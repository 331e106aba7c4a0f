// Stand-in for the CAD host's UI API (RevitAPIUI, Autodesk.Revit.UI): the application and document objects handed
// to add-ins, command interfaces, dockable panes and the UI events (raised by the host). Only the members that
// built code calls.
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    public enum Result { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public interface IExternalCommandAvailability
    {
        bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories);
    }

    public class ExternalCommandData
    {
        public UIApplication Application { get; set; }
    }

    /// <summary>What an add-in gets at start: the session (in its private field, which add-ins read), its panes and
    /// the UI events.</summary>
    public class UIControlledApplication
    {
        private readonly UIApplication m_uiapplication;

        public UIControlledApplication(UIApplication application) { m_uiapplication = application; }

        public Autodesk.Revit.ApplicationServices.ControlledApplication ControlledApplication => m_uiapplication.Application.Controlled;
        public IntPtr MainWindowHandle { get; set; }

        /// <summary>The panes the add-ins registered, with their titles.</summary>
        public readonly Dictionary<DockablePaneId, string> Panes = new Dictionary<DockablePaneId, string>();

        public void RegisterDockablePane(DockablePaneId id, string title, IDockablePaneProvider provider)
        {
            if (Panes.ContainsKey(id)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The pane is already registered.");
            // The provider fills fresh data that is then dropped, so the content, initial state
            // and visibility it sets are not used here; in Revit they decide the pane's content
            // and where and whether it first shows.
            provider.SetupDockablePane(new DockablePaneProviderData());
            Panes[id] = title;
        }

        public event EventHandler<IdlingEventArgs> Idling { add => m_uiapplication.Idling += value; remove => m_uiapplication.Idling -= value; }
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add => m_uiapplication.DialogBoxShowing += value; remove => m_uiapplication.DialogBoxShowing -= value; }
        public event EventHandler<ApplicationClosingEventArgs> ApplicationClosing { add => m_uiapplication.ApplicationClosing += value; remove => m_uiapplication.ApplicationClosing -= value; }
        public event EventHandler<ViewActivatingEventArgs> ViewActivating { add => m_uiapplication.ViewActivating += value; remove => m_uiapplication.ViewActivating -= value; }
        public event EventHandler<ViewActivatedEventArgs> ViewActivated { add => m_uiapplication.ViewActivated += value; remove => m_uiapplication.ViewActivated -= value; }

        /// <summary>The host's part: one idle moment of the session.</summary>
        public void RaiseIdling() => m_uiapplication.RaiseIdling();

        /// <summary>The host's part: one of its dialogs is about to show; the add-ins may answer it.</summary>
        public int RaiseDialogBoxShowing(DialogBoxShowingEventArgs e) => m_uiapplication.RaiseDialogBoxShowing(e);

        public AddInCommandBinding CreateAddInCommandBinding(RevitCommandId id) => m_uiapplication.CreateAddInCommandBinding(id);
        public void RemoveAddInCommandBinding(RevitCommandId id) => m_uiapplication.RemoveAddInCommandBinding(id);
    }

    public class UIApplication
    {
        public UIApplication(Autodesk.Revit.ApplicationServices.Application application) { Application = application; }
        public Autodesk.Revit.ApplicationServices.Application Application { get; }
        public UIDocument ActiveUIDocument { get; set; }
        /// <summary>
        /// A fixed 1280 by 1024 rectangle until set here; in Revit it gives the main window's
        /// actual extents.
        /// </summary>
        public Rectangle MainWindowExtents { get; set; } = new Rectangle(0, 0, 1280, 1024);
        /// <summary>The external applications the host loaded.</summary>
        public List<IExternalApplication> LoadedApplications { get; } = new List<IExternalApplication>();

        public event EventHandler<IdlingEventArgs> Idling;
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;
        public event EventHandler<ApplicationClosingEventArgs> ApplicationClosing;
        public event EventHandler<ViewActivatingEventArgs> ViewActivating;
        public event EventHandler<ViewActivatedEventArgs> ViewActivated;

        /// <summary>The host's part: one idle moment of the session; external events raised since run now.</summary>
        public void RaiseIdling()
        {
            Idling?.Invoke(this, new IdlingEventArgs());
            ExternalEvent.RunPending(this);
        }

        /// <summary>The host's part: one of its dialogs is about to show; the add-ins may answer it.</summary>
        public int RaiseDialogBoxShowing(DialogBoxShowingEventArgs e)
        {
            DialogBoxShowing?.Invoke(this, e);
            return e.OverriddenResult;
        }

        /// <summary>The host's part: the session is closing.</summary>
        public void RaiseApplicationClosing() => ApplicationClosing?.Invoke(this, new ApplicationClosingEventArgs());

        /// <summary>Commands that add-ins took over, by command name.</summary>
        readonly Dictionary<string, AddInCommandBinding> bindings = new Dictionary<string, AddInCommandBinding>();

        public AddInCommandBinding CreateAddInCommandBinding(RevitCommandId id)
        {
            if (bindings.ContainsKey(id.Name)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The command is already bound.");
            id.HasBinding = true;
            return bindings[id.Name] = new AddInCommandBinding(id);
        }

        public void RemoveAddInCommandBinding(RevitCommandId id)
        {
            bindings.Remove(id.Name);
            id.HasBinding = false;
        }

        /// <summary>Runs a host command: the add-in's binding where one took it over, else the host's own command
        /// (queued in CommandHandlerService.Invoked). Returns whether a binding ran it.</summary>
        public bool RunCommand(string name)
        {
            if (bindings.TryGetValue(name, out var binding))
            {
                binding.RaiseExecuted(this, new ExecutedEventArgs(binding.RevitCommandId, ActiveUIDocument?.Document));
                return true;
            }
            UIFrameworkServices.CommandHandlerService.invokeCommandHandler(name);
            return false;
        }

        /// <summary>Posts a host command; it runs as the host's own command.</summary>
        public void PostCommand(RevitCommandId id) => UIFrameworkServices.CommandHandlerService.invokeCommandHandler(id.Name);

        public UIDocument OpenAndActivateDocument(string path)
        {
            ActiveUIDocument = new UIDocument(Application.OpenDocumentFile(path));
            return ActiveUIDocument;
        }

        /// <summary>
        /// options and detachAndPrompt are ignored here and only the path is used; Revit applies
        /// them when it opens the document.
        /// </summary>
        public UIDocument OpenAndActivateDocument(ModelPath path, OpenOptions options, bool detachAndPrompt) =>
            OpenAndActivateDocument(ModelPathUtils.ConvertModelPathToUserVisiblePath(path));

        readonly Dictionary<DockablePaneId, DockablePane> panes = new Dictionary<DockablePaneId, DockablePane>();
        public DockablePane GetDockablePane(DockablePaneId id)
        {
            if (!panes.TryGetValue(id, out var pane))
                panes[id] = pane = new DockablePane(id);
            return pane;
        }
    }

    public class Rectangle
    {
        public Rectangle(int left, int top, int right, int bottom) { Left = left; Top = top; Right = right; Bottom = bottom; }
        public int Left { get; }
        public int Top { get; }
        public int Right { get; }
        public int Bottom { get; }
        public override string ToString() => "(" + Left + ", " + Top + ", " + Right + ", " + Bottom + ")";
    }

    public class UIDocument
    {
        public UIDocument(Document document) { Document = document; }
        public Document Document { get; }
        public View ActiveView { get => Document.ActiveView; set => Document.ActiveView = value; }
        public Autodesk.Revit.UI.Selection.Selection Selection { get; } = new Autodesk.Revit.UI.Selection.Selection();
        /// <summary>
        /// Gives at most one view here, the active one; Revit gives every open view of the
        /// document.
        /// </summary>
        public IList<UIView> GetOpenUIViews() => Document.ActiveView == null ? new List<UIView>() : new List<UIView> { new UIView(Document.ActiveView) };
        /// <summary>
        /// Does nothing here; in Revit it redraws the active view.
        /// </summary>
        public void RefreshActiveView() { }
        /// <summary>Shows the host's Save As dialog (none here: nothing is saved).</summary>
        public bool SaveAs() => false;
    }

    public class UIView
    {
        /// <summary>
        /// Zoom corners start at a fixed (-50, -50, 0) to (50, 50, 0), and GetZoomCorners returns
        /// the corners ZoomAndCenterRectangle last stored; in Revit both reflect the view's actual
        /// zoom on screen.
        /// </summary>
        XYZ min = new XYZ(-50, -50, 0), max = new XYZ(50, 50, 0);
        internal UIView(View view) { ViewId = view.Id; }
        public ElementId ViewId { get; }
        public IList<XYZ> GetZoomCorners() => new List<XYZ> { min, max };
        public void ZoomAndCenterRectangle(XYZ corner1, XYZ corner2) { min = corner1; max = corner2; }
    }

    /// <summary>A host command: its name and the number the host's main window takes as WM_COMMAND (numbered here in
    /// the order the commands are first looked up).</summary>
    public class RevitCommandId
    {
        static readonly Dictionary<string, RevitCommandId> known = new Dictionary<string, RevitCommandId>();
        RevitCommandId(string name, int id) { Name = name; Id = id; }
        public string Name { get; }
        public int Id { get; }
        public bool HasBinding { get; internal set; }
        public static RevitCommandId LookupPostableCommandId(PostableCommand command) => LookupCommandId("ID_" + command.ToString().ToUpperInvariant());
        /// <summary>
        /// Any name gets an id here, made on first lookup and kept for later ones, so the same name
        /// gives the same object; in Revit an unknown name gives null.
        /// </summary>
        public static RevitCommandId LookupCommandId(string name)
        {
            lock (known)
                return known.TryGetValue(name, out var id) ? id : known[name] = new RevitCommandId(name, 40000 + known.Count);
        }
    }

    public enum PostableCommand { Open, Close, Print, ReloadLatest, ManageLinks, ImportCAD, ImportGBXML, RenderInCloud }

    public class DockablePaneId
    {
        public DockablePaneId(Guid guid) { Guid = guid; }
        public Guid Guid { get; }
        public override bool Equals(object obj) => obj is DockablePaneId other && other.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    public enum DockPosition { Top = 56, Left = 59, Right = 60, Bottom = 57, Floating = 58, Tabbed = 61 }

    public class DockablePaneState
    {
        public DockPosition DockPosition { get; set; }
        public DockablePaneId TabBehind { get; set; }
    }

    public class DockablePaneProviderData
    {
        /// <summary>The pane's content (a WPF element).</summary>
        public object FrameworkElement { get; set; }
        public DockablePaneState InitialState { get; set; }
        public bool VisibleByDefault { get; set; } = true;
    }

    public interface IDockablePaneProvider
    {
        void SetupDockablePane(DockablePaneProviderData data);
    }

    public class DockablePane
    {
        bool shown;
        internal DockablePane(DockablePaneId id) { Id = id; }
        public DockablePaneId Id { get; }
        /// <summary>
        /// Show and Hide only set a flag that IsShown reads; in Revit they show or hide the pane's
        /// window.
        /// </summary>
        public void Show() { shown = true; }
        public void Hide() { shown = false; }
        public bool IsShown() => shown;
    }
}

namespace Autodesk.Revit.UI
{
    /// <summary>A host command that an add-in took over: its Executed handlers run in place of the command.</summary>
    public class AddInCommandBinding
    {
        internal AddInCommandBinding(RevitCommandId id) { RevitCommandId = id; }
        public RevitCommandId RevitCommandId { get; }
        public event EventHandler<ExecutedEventArgs> Executed;
        internal void RaiseExecuted(object sender, ExecutedEventArgs e) => Executed?.Invoke(sender, e);
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public enum ExternalEventRequest { Accepted, Pending, Denied, TimedOut }

    /// <summary>An add-in's request to run code in the host's API context: raised requests run at the next idle
    /// moment (UIApplication.RaiseIdling).</summary>
    public class ExternalEvent : IDisposable
    {
        static readonly List<ExternalEvent> pending = new List<ExternalEvent>();
        readonly IExternalEventHandler handler;
        ExternalEvent(IExternalEventHandler handler) { this.handler = handler; }
        public static ExternalEvent Create(IExternalEventHandler handler) => new ExternalEvent(handler);
        public bool IsPending { get { lock (pending) return pending.Contains(this); } }
        public ExternalEventRequest Raise()
        {
            lock (pending)
            {
                if (pending.Contains(this)) return ExternalEventRequest.Pending;
                pending.Add(this);
            }
            return ExternalEventRequest.Accepted;
        }
        internal static void RunPending(UIApplication app)
        {
            List<ExternalEvent> run;
            lock (pending) { run = new List<ExternalEvent>(pending); pending.Clear(); }
            foreach (var e in run) e.handler.Execute(app);
        }
        public void Dispose() { lock (pending) pending.Remove(this); }
    }
}

namespace Autodesk.Revit.UI.Selection
{
    public class Selection
    {
        ICollection<ElementId> ids = new List<ElementId>();
        public ICollection<ElementId> GetElementIds() => new List<ElementId>(ids);
        public void SetElementIds(ICollection<ElementId> elementIds) { ids = new List<ElementId>(elementIds); }
    }
}

namespace Autodesk.Revit.UI.Events
{
    using Autodesk.Revit.DB;

    public class IdlingEventArgs : EventArgs { }
    public class ExecutedEventArgs : EventArgs
    {
        public ExecutedEventArgs(Autodesk.Revit.UI.RevitCommandId commandId, Document document) { CommandId = commandId; ActiveDocument = document; }
        public Autodesk.Revit.UI.RevitCommandId CommandId { get; }
        public Document ActiveDocument { get; }
    }
    public class ApplicationClosingEventArgs : EventArgs { }
    /// <summary>
    /// Carries nothing here; in Revit these arguments give the document and the current and new
    /// active views.
    /// </summary>
    public class ViewActivatingEventArgs : EventArgs { }
    public class ViewActivatedEventArgs : EventArgs
    {
        /// <summary>
        /// Only the document here; in Revit these arguments also give the current and previous
        /// active views and the status.
        /// </summary>
        public Document Document { get; set; }
    }

    public class DialogBoxShowingEventArgs : EventArgs
    {
        public DialogBoxShowingEventArgs(string dialogId) { DialogId = dialogId; }
        public string DialogId { get; }
        internal int OverriddenResult { get; private set; }
        public bool OverrideResult(int resultCode) { OverriddenResult = resultCode; return true; }
    }

    public class TaskDialogShowingEventArgs : DialogBoxShowingEventArgs
    {
        public TaskDialogShowingEventArgs(string dialogId, string message) : base(dialogId) { Message = message; }
        public string Message { get; }
    }
}
