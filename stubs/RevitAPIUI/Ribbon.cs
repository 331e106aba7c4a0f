// Stand-in for the CAD host's UI API (RevitAPIUI): ribbon panels and push buttons held in memory, task dialogs
// (answered by the host's stand-in: TaskDialog.Answer, else Ok).
using System;
using System.Collections.Generic;

namespace Autodesk.Revit.UI
{
    public class RibbonPanel
    {
        public RibbonPanel(string name) { Name = name; }
        public string Name { get; set; }
        /// <summary>The buttons added, in order.</summary>
        public readonly List<PushButtonData> Items = new List<PushButtonData>();
        public RibbonItem AddItem(PushButtonData data) { Items.Add(data); return new RibbonItem(); }
        public void AddSeparator() { }
    }

    public class RibbonItem
    {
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

    public enum TaskDialogResult { None = 0, Ok = 1, Cancel = 2, Yes = 6, No = 7, Close = 8 }

    public class TaskDialog
    {
        public TaskDialog(string title) { Title = title; }
        public string Title { get; }
        public bool TitleAutoPrefix { get; set; } = true;
        public string MainInstruction { get; set; }
        public string ExpandedContent { get; set; }

        /// <summary>The host's part: answers a shown dialog (default Ok).</summary>
        public static Func<TaskDialog, TaskDialogResult> Answer;

        public TaskDialogResult Show() => Answer?.Invoke(this) ?? TaskDialogResult.Ok;
    }
}
