// Stand-in for the CAD host's UI API (RevitAPIUI): ribbon panels and push buttons held in memory, task dialogs
// (answered by the host's stand-in: TaskDialog.Answer, else Ok).
using System;
using System.Collections.Generic;

namespace Autodesk.Revit.UI
{
    public class RibbonPanel
    {
        public RibbonPanel(string name) { Name = name; }
        /// <summary>A panel over a host ribbon panel (as the host makes for add-ins): its buttons go on that panel,
        /// with ids the host runs as external commands.</summary>
        internal RibbonPanel(Autodesk.Windows.RibbonPanel panel, string parentId) { WindowsPanel = panel; ParentId = parentId; }
        public string Name { get => name ?? WindowsPanel?.Source?.Title; set => name = value; }
        string name;
        internal Autodesk.Windows.RibbonPanel WindowsPanel { get; }
        internal string ParentId { get; }
        /// <summary>The buttons added, in order.</summary>
        public readonly List<PushButtonData> Items = new List<PushButtonData>();
        /// <summary>The external commands of the buttons on host panels, by the command id of their ribbon item.</summary>
        public static readonly Dictionary<string, PushButtonData> ExternalCommands = new Dictionary<string, PushButtonData>();
        public RibbonItem AddItem(PushButtonData data)
        {
            Items.Add(data);
            if (WindowsPanel != null)
            {
                string id = "CustomCtrl_%" + ParentId + "%" + Name + "%" + data.Name;
                ExternalCommands[id] = data;
                WindowsPanel.Source.Items.Add(new Autodesk.Windows.RibbonButton { Id = id, Text = data.Text, Name = data.Name });
            }
            return new PushButton(data);
        }
        public void AddSeparator() { }
    }

    public class RibbonItem
    {
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public string ItemText { get; set; }
        public string ToolTip { get; set; }
    }

    public class PushButton : RibbonItem
    {
        public PushButton(PushButtonData data) { Data = data; ItemText = data.Text; ToolTip = data.ToolTip; }
        public PushButtonData Data { get; }
        public string Name => Data.Name;
        public object Image { get => Data.Image; set => Data.Image = value; }
        public object LargeImage { get => Data.LargeImage; set => Data.LargeImage = value; }
        public string AvailabilityClassName { get => Data.AvailabilityClassName; set => Data.AvailabilityClassName = value; }
    }

    public class PushButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className)
        {
            Name = name;
            Text = text;
            AssemblyName = assemblyName;
            ClassName = className;
        }
        public string Name { get; }
        public string Text { get; set; }
        public string AssemblyName { get; }
        public string ClassName { get; }
        public string AvailabilityClassName { get; set; }
        public string ToolTip { get; set; }
        /// <summary>Images are kept as plain objects (no WPF needed here).</summary>
        public object Image { get; set; }
        public object LargeImage { get; set; }
    }

    public enum TaskDialogResult { None = 0, Ok = 1, Cancel = 2, Yes = 6, No = 7, Close = 8, CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }

    public enum TaskDialogCommandLinkId { CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }

    [Flags]
    public enum TaskDialogCommonButtons { None = 0, Ok = 1, Yes = 2, No = 4, Cancel = 8, Retry = 16, Close = 32 }

    public class TaskDialog
    {
        public TaskDialog(string title) { Title = title; }
        public string Title { get; }
        public bool TitleAutoPrefix { get; set; } = true;
        public string MainInstruction { get; set; }
        public string ExpandedContent { get; set; }
        public string MainContent { get; set; }
        public TaskDialogCommonButtons CommonButtons { get; set; }
        /// <summary>The command links added, by id.</summary>
        public readonly Dictionary<TaskDialogCommandLinkId, string> CommandLinks = new Dictionary<TaskDialogCommandLinkId, string>();
        public void AddCommandLink(TaskDialogCommandLinkId id, string mainContent) { CommandLinks[id] = mainContent; }

        /// <summary>The host's part: answers a shown dialog (default Ok).</summary>
        public static Func<TaskDialog, TaskDialogResult> Answer;

        public TaskDialogResult Show() => Answer?.Invoke(this) ?? TaskDialogResult.Ok;
    }
}
