// Stand-in for the CAD host's UI API (RevitAPIUI, Autodesk.Revit.UI): the application and document objects handed
// to add-ins, commands, ribbon items (held in memory), dockable panes and task dialogs (answered by the host's
// stand-in). Only the members that built code calls.
using System;
using System.Collections.Generic;
using System.Linq;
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
        public View View { get; set; }
        public IDictionary<string, string> JournalData { get; set; } = new Dictionary<string, string>();
    }

    public class UIControlledApplication
    {
        public UIControlledApplication(Autodesk.Revit.ApplicationServices.Application application) { ControlledApplication = application; }
        public Autodesk.Revit.ApplicationServices.ControlledApplication ControlledApplication { get; }
        internal UIApplication UIApplication { get; set; }
        public IntPtr MainWindowHandle { get; set; }
        public bool IsLateAddinLoading { get; set; }
        public AddInId ActiveAddInId { get; set; } = new AddInId(Guid.Empty);

        internal readonly List<string> tabs = new List<string>();
        internal readonly List<RibbonPanel> panels = new List<RibbonPanel>();
        internal readonly Dictionary<DockablePaneId, IDockablePaneProvider> panes = new Dictionary<DockablePaneId, IDockablePaneProvider>();

        public void CreateRibbonTab(string tabName)
        {
            if (tabs.Contains(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("Tab " + tabName + " already exists.");
            tabs.Add(tabName);
        }
        public RibbonPanel CreateRibbonPanel(string panelName) => CreateRibbonPanel("Add-Ins", panelName);
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName)
        {
            var panel = new RibbonPanel(tabName, panelName);
            panels.Add(panel);
            return panel;
        }
        public List<RibbonPanel> GetRibbonPanels(string tabName) => panels.Where(p => p.TabName == tabName).ToList();
        public void RegisterDockablePane(DockablePaneId id, string title, IDockablePaneProvider provider)
        {
            var data = new DockablePaneProviderData();
            provider.SetupDockablePane(data);
            panes[id] = provider;
            titles[id] = title;
        }
        internal readonly Dictionary<DockablePaneId, string> titles = new Dictionary<DockablePaneId, string>();

        public event EventHandler<IdlingEventArgs> Idling;
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;
        public event EventHandler<ApplicationClosingEventArgs> ApplicationClosing;
        public event EventHandler<ViewActivatingEventArgs> ViewActivating;
        public event EventHandler<ViewActivatedEventArgs> ViewActivated;

        /// <summary>The host's part: one idle moment of the session.</summary>
        public void RaiseIdling() => Idling?.Invoke(UIApplication, new IdlingEventArgs());
        public void RaiseDialogBoxShowing(DialogBoxShowingEventArgs e) => DialogBoxShowing?.Invoke(UIApplication, e);
        public void RaiseApplicationClosing() => ApplicationClosing?.Invoke(this, new ApplicationClosingEventArgs());
        public void RaiseViewActivated(Document document, View previous, View current) =>
            ViewActivated?.Invoke(UIApplication, new ViewActivatedEventArgs { Document = document, PreviousActiveView = previous, CurrentActiveView = current });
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

    public class AddInId
    {
        public AddInId(Guid guid) { Guid = guid; }
        public Guid Guid { get; }
        public Guid GetGUID() => Guid;
    }

    public class UIApplication
    {
        public UIApplication(Autodesk.Revit.ApplicationServices.Application application) { Application = application; }
        public UIApplication(UIControlledApplication controlled)
        {
            Application = (Autodesk.Revit.ApplicationServices.Application)controlled.ControlledApplication;
            Controlled = controlled;
            controlled.UIApplication = this;
        }
        public Autodesk.Revit.ApplicationServices.Application Application { get; }
        internal UIControlledApplication Controlled { get; }
        public UIDocument ActiveUIDocument { get; set; }
        public IntPtr MainWindowHandle { get; set; }
        public Rectangle MainWindowExtents { get; set; } = new Rectangle(0, 0, 1280, 1024);
        /// <summary>The external applications the host loaded (set by the host's stand-in).</summary>
        public List<IExternalApplication> LoadedApplications { get; } = new List<IExternalApplication>();

        public UIDocument OpenAndActivateDocument(string path)
        {
            var document = Application.OpenDocumentFile(path);
            ActiveUIDocument = new UIDocument(document);
            return ActiveUIDocument;
        }
        public UIDocument OpenAndActivateDocument(ModelPath path, OpenOptions options, bool detachAndPrompt) =>
            OpenAndActivateDocument(ModelPathUtils.ConvertModelPathToUserVisiblePath(path));

        /// <summary>Posted commands wait here until the host runs them.</summary>
        public readonly Queue<RevitCommandId> PostedCommands = new Queue<RevitCommandId>();
        public void PostCommand(RevitCommandId commandId) { PostedCommands.Enqueue(commandId); }
        public bool CanPostCommand(RevitCommandId commandId) => commandId != null;

        internal readonly Dictionary<RevitCommandId, AddInCommandBinding> bindings = new Dictionary<RevitCommandId, AddInCommandBinding>();
        public AddInCommandBinding CreateAddInCommandBinding(RevitCommandId commandId)
        {
            if (bindings.ContainsKey(commandId)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The command is already bound.");
            return bindings[commandId] = new AddInCommandBinding(commandId);
        }
        public void RemoveAddInCommandBinding(RevitCommandId commandId) { bindings.Remove(commandId); }

        public DockablePane GetDockablePane(DockablePaneId id) => new DockablePane(id);

        public event EventHandler<IdlingEventArgs> Idling
        {
            add { if (Controlled != null) Controlled.Idling += value; }
            remove { if (Controlled != null) Controlled.Idling -= value; }
        }
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing
        {
            add { if (Controlled != null) Controlled.DialogBoxShowing += value; }
            remove { if (Controlled != null) Controlled.DialogBoxShowing -= value; }
        }
        public event EventHandler<ViewActivatedEventArgs> ViewActivated
        {
            add { if (Controlled != null) Controlled.ViewActivated += value; }
            remove { if (Controlled != null) Controlled.ViewActivated -= value; }
        }
    }

    public class UIDocument
    {
        public UIDocument(Document document) { Document = document; }
        public Document Document { get; }
        public View ActiveView { get => Document.ActiveView; set => Document.ActiveView = value; }
        public Autodesk.Revit.UI.Selection.Selection Selection { get; } = new Autodesk.Revit.UI.Selection.Selection();
        public IList<UIView> GetOpenUIViews() => Document.ActiveView == null ? new List<UIView>() : new List<UIView> { new UIView(Document.ActiveView) };
        public void RefreshActiveView() { }
        /// <summary>Shows the host's Save As dialog (none here: nothing is saved).</summary>
        public bool SaveAs() => false;
        public void ShowElements(ICollection<ElementId> ids) { }
        public void ShowElements(ElementId id) { }
    }

    public class UIView
    {
        internal UIView(View view) { ViewId = view.Id; }
        public ElementId ViewId { get; }
        XYZ min = new XYZ(-50, -50, 0), max = new XYZ(50, 50, 0);
        public void ZoomToFit() { }
        public IList<XYZ> GetZoomCorners() => new List<XYZ> { min, max };
        public void ZoomAndCenterRectangle(XYZ corner1, XYZ corner2) { min = corner1; max = corner2; }
    }

    public class RevitCommandId
    {
        RevitCommandId(string name, int id) { Name = name; Id = id; }
        public string Name { get; }
        public int Id { get; }
        public bool HasBinding { get; internal set; }
        static readonly Dictionary<string, RevitCommandId> byName = new Dictionary<string, RevitCommandId>();
        static int nextId = 1;
        public static RevitCommandId LookupCommandId(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            lock (byName)
                return byName.TryGetValue(name, out var id) ? id : byName[name] = new RevitCommandId(name, nextId++);
        }
        public static RevitCommandId LookupPostableCommandId(PostableCommand command) => LookupCommandId("ID_" + command.ToString().ToUpperInvariant());
        public override string ToString() => Name;
    }

    public enum PostableCommand
    {
        Open, Save, SaveAsProject, SaveAsFamily, SaveAsTemplate, Print, ReloadLatest, SynchronizeAndModifySettings,
        SynchronizeNow, ManageLinks, LinkRevit, LinkIFC, LinkCAD, ImportCAD, LoadFamily, CloseInactiveViews, ExportImage,
        DWFMarkup, PointCloud, Render, RenderInCloud, ETransmit, Close, ImportGBXML
    }

    public class AddInCommandBinding
    {
        internal AddInCommandBinding(RevitCommandId commandId) { RevitCommandId = commandId; }
        public RevitCommandId RevitCommandId { get; }
        public event EventHandler<ExecutedEventArgs> Executed;
        public event EventHandler<BeforeExecutedEventArgs> BeforeExecuted;
        public event EventHandler<CanExecuteEventArgs> CanExecute;

        /// <summary>The host's part: run the bound command; true when the add-in took it.</summary>
        public bool Run(object sender, Document document)
        {
            var before = new BeforeExecutedEventArgs { CommandId = RevitCommandId, ActiveDocument = document };
            BeforeExecuted?.Invoke(sender, before);
            if (before.Cancel) return false;
            if (Executed == null) return false;
            Executed(sender, new ExecutedEventArgs { CommandId = RevitCommandId, ActiveDocument = document });
            return true;
        }
    }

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
        public System.Windows.Rect FloatingRectangle { get; set; }
    }

    public class DockablePaneProviderData
    {
        public object FrameworkElement { get; set; }
        public DockablePaneState InitialState { get; set; } = new DockablePaneState();
        public bool VisibleByDefault { get; set; } = true;
    }

    public interface IDockablePaneProvider
    {
        void SetupDockablePane(DockablePaneProviderData data);
    }

    public class DockablePane
    {
        internal DockablePane(DockablePaneId id) { Id = id; }
        public DockablePaneId Id { get; }
        bool shown;
        public void Show() { shown = true; }
        public void Hide() { shown = false; }
        public bool IsShown() => shown;
        public string GetTitle() => "";
        public static bool PaneExists(DockablePaneId id) => true;
        public static bool PaneIsRegistered(DockablePaneId id) => true;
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
    public class RevitAPIEventArgs : EventArgs
    {
        public bool Cancellable { get; protected set; }
    }

    public class RevitAPIPreEventArgs : Autodesk.Revit.DB.Events.RevitAPIPreEventArgs { }

    public class IdlingEventArgs : RevitAPIEventArgs
    {
        public void SetRaiseWithoutDelay() { RaiseWithoutDelay = true; }
        internal bool RaiseWithoutDelay { get; private set; }
    }

    public class ApplicationClosingEventArgs : Autodesk.Revit.DB.Events.RevitAPIPreEventArgs { }

    public class DialogBoxShowingEventArgs : RevitAPIEventArgs
    {
        public string DialogId { get; set; }
        public int HelpId { get; set; } = -1;
        public int OverriddenResult { get; private set; }
        public bool OverrideResult(int resultCode) { OverriddenResult = resultCode; return true; }
    }

    public class TaskDialogShowingEventArgs : DialogBoxShowingEventArgs
    {
        public string Message { get; set; }
    }

    public class MessageBoxShowingEventArgs : DialogBoxShowingEventArgs
    {
        public string Message { get; set; }
        public int DialogType { get; set; }
    }

    public class ViewActivatingEventArgs : Autodesk.Revit.DB.Events.RevitAPIPreEventArgs
    {
        public Document Document { get; set; }
        public View CurrentActiveView { get; set; }
        public View NewActiveView { get; set; }
    }

    public class ViewActivatedEventArgs : Autodesk.Revit.DB.Events.RevitAPIPostEventArgs
    {
        public Document Document { get; set; }
        public View PreviousActiveView { get; set; }
        public View CurrentActiveView { get; set; }
    }

    public class BeforeExecutedEventArgs : Autodesk.Revit.DB.Events.RevitAPIPreEventArgs
    {
        public RevitCommandId CommandId { get; set; }
        public Document ActiveDocument { get; set; }
        public bool Cancel { get; set; }
    }

    public class ExecutedEventArgs : EventArgs
    {
        public RevitCommandId CommandId { get; set; }
        public Document ActiveDocument { get; set; }
    }

    public class CanExecuteEventArgs : EventArgs
    {
        public RevitCommandId CommandId { get; set; }
        public Document ActiveDocument { get; set; }
        public bool CanExecute { get; set; }
    }
}
