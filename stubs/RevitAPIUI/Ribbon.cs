// Stand-in for the CAD host's UI API (RevitAPIUI): ribbon panels and buttons held in memory, task dialogs answered
// by the host's stand-in, external events run when the host calls RaisePending.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.UI
{
    public class RibbonPanel
    {
        internal RibbonPanel(string tabName, string name) { TabName = tabName; Name = name; Title = name; }
        public string TabName { get; }
        public string Name { get; set; }
        public string Title { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        readonly List<RibbonItem> items = new List<RibbonItem>();
        public RibbonItem AddItem(RibbonItemData data)
        {
            RibbonItem item = data is PushButtonData push ? new PushButton(push) : new RibbonItem(data);
            items.Add(item);
            return item;
        }
        public IList<RibbonItem> AddStackedItems(RibbonItemData a, RibbonItemData b) => new List<RibbonItem> { AddItem(a), AddItem(b) };
        public IList<RibbonItem> AddStackedItems(RibbonItemData a, RibbonItemData b, RibbonItemData c) => new List<RibbonItem> { AddItem(a), AddItem(b), AddItem(c) };
        public void AddSeparator() { }
        public void AddSlideOut() { }
        public IList<RibbonItem> GetItems() => items.ToList();
    }

    public class RibbonItemData
    {
        public RibbonItemData(string name) { Name = name; }
        public string Name { get; }
        public string Text { get; set; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public object ToolTipImage { get; set; }
        public void SetContextualHelp(ContextualHelp help) { ContextualHelp = help; }
        internal ContextualHelp ContextualHelp { get; private set; }
    }

    public class ButtonData : RibbonItemData
    {
        public ButtonData(string name, string text) : base(name) { Text = text; }
        public object Image { get; set; }
        public object LargeImage { get; set; }
    }

    public class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text)
        {
            AssemblyName = assemblyName;
            ClassName = className;
        }
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }
        public string AvailabilityClassName { get; set; }
    }

    public enum ContextualHelpType { None, Url, ChmFile, ContextId }

    public class ContextualHelp
    {
        public ContextualHelp(ContextualHelpType type, string path) { HelpType = type; HelpPath = path; }
        public ContextualHelpType HelpType { get; }
        public string HelpPath { get; }
    }

    public class RibbonItem
    {
        internal RibbonItem(RibbonItemData data)
        {
            Name = data.Name;
            ItemText = data.Text;
            ToolTip = data.ToolTip;
        }
        public string Name { get; }
        public string ItemText { get; set; }
        public string ToolTip { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public string LongDescription { get; set; }
        public void SetContextualHelp(ContextualHelp help) { }
    }

    public class RibbonButton : RibbonItem
    {
        internal RibbonButton(ButtonData data) : base(data) { Image = data.Image; LargeImage = data.LargeImage; }
        public object Image { get; set; }
        public object LargeImage { get; set; }
    }

    public class PushButton : RibbonButton
    {
        internal PushButton(PushButtonData data) : base(data)
        {
            AssemblyName = data.AssemblyName;
            ClassName = data.ClassName;
            AvailabilityClassName = data.AvailabilityClassName;
        }
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }
        public string AvailabilityClassName { get; set; }
    }

    public enum TaskDialogResult { None = 0, Ok = 1, Cancel = 2, Retry = 4, Yes = 6, No = 7, Close = 8, CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }
    [Flags] public enum TaskDialogCommonButtons { None = 0, Ok = 1, Yes = 2, No = 4, Cancel = 8, Retry = 16, Close = 32 }
    public enum TaskDialogCommandLinkId { CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }
    public enum TaskDialogIcon { TaskDialogIconNone, TaskDialogIconWarning, TaskDialogIconError, TaskDialogIconInformation, TaskDialogIconShield }

    public class TaskDialog
    {
        public TaskDialog(string title) { Title = title; }
        public string Title { get; set; }
        public string MainInstruction { get; set; }
        public string MainContent { get; set; }
        public string ExpandedContent { get; set; }
        public string FooterText { get; set; }
        public string VerificationText { get; set; }
        public TaskDialogIcon MainIcon { get; set; }
        public TaskDialogCommonButtons CommonButtons { get; set; }
        public TaskDialogResult DefaultButton { get; set; }
        public bool AllowCancellation { get; set; } = true;
        public bool TitleAutoPrefix { get; set; } = true;
        readonly Dictionary<TaskDialogCommandLinkId, string> links = new Dictionary<TaskDialogCommandLinkId, string>();
        public void AddCommandLink(TaskDialogCommandLinkId id, string mainContent) { links[id] = mainContent; }
        public void AddCommandLink(TaskDialogCommandLinkId id, string mainContent, string supportingContent) { links[id] = mainContent; }
        public bool WasVerificationChecked() => false;

        /// <summary>The host's part: answers a shown dialog (the default button, else Ok/the first link); every
        /// shown dialog is kept in <see cref="Shown"/>.</summary>
        public static Func<TaskDialog, TaskDialogResult> Answer;
        public static readonly List<string> Shown = new List<string>();

        public TaskDialogResult Show()
        {
            Shown.Add((MainInstruction ?? "") + (MainContent != null ? "\n" + MainContent : ""));
            if (Answer != null) return Answer(this);
            if (DefaultButton != TaskDialogResult.None) return DefaultButton;
            if (links.Count > 0) return (TaskDialogResult)(int)links.Keys.Min();
            return (CommonButtons & TaskDialogCommonButtons.Ok) != 0 || CommonButtons == TaskDialogCommonButtons.None ? TaskDialogResult.Ok
                : (CommonButtons & TaskDialogCommonButtons.Yes) != 0 ? TaskDialogResult.Yes : TaskDialogResult.Close;
        }

        public static TaskDialogResult Show(string title, string mainInstruction) =>
            new TaskDialog(title) { MainInstruction = mainInstruction }.Show();
        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons) =>
            new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons }.Show();
        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons, TaskDialogResult defaultButton) =>
            new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons, DefaultButton = defaultButton }.Show();
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public enum ExternalEventRequest { Accepted, Pending, Denied, TimedOut }

    public class ExternalEvent : IDisposable
    {
        readonly IExternalEventHandler handler;
        bool pending;
        static readonly List<ExternalEvent> all = new List<ExternalEvent>();
        ExternalEvent(IExternalEventHandler handler) { this.handler = handler; }
        public static ExternalEvent Create(IExternalEventHandler handler) { var e = new ExternalEvent(handler); lock (all) all.Add(e); return e; }
        public ExternalEventRequest Raise() { if (pending) return ExternalEventRequest.Pending; pending = true; return ExternalEventRequest.Accepted; }
        public bool IsPending => pending;
        public void Dispose() { lock (all) all.Remove(this); }

        /// <summary>The host's part: run the raised events' handlers (at idle time).</summary>
        public static void RaisePending(UIApplication app)
        {
            List<ExternalEvent> raised;
            lock (all) raised = all.Where(e => e.pending).ToList();
            foreach (var e in raised) { e.pending = false; e.handler.Execute(app); }
        }
    }
}
