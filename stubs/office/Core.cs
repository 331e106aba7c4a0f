// Stand-in for Microsoft Office's shared type library (Microsoft.Office.Core): the ribbon, command bar, COM add-in,
// file dialog and document property interfaces that the Office add-in (045) calls. Office is a host program that
// can't be had here: these are its interfaces only, which a host (or a test) implements.
namespace Microsoft.Office.Core
{
    using System.Collections;

    public interface IRibbonUI
    {
        void Invalidate();
        void InvalidateControl(string controlID);
    }

    public interface IRibbonControl
    {
        string Id { get; }
        object Context { get; }
        string Tag { get; }
    }

    public interface IRibbonExtensibility
    {
        string GetCustomUI(string ribbonID);
    }

    /// <summary>
    /// Only the button type is defined here, unlike Office's MsoControlType, which also has other
    /// control types such as msoControlPopup.
    /// </summary>
    public enum MsoControlType
    {
        msoControlButton = 1,
    }

    /// <summary>
    /// This stub omits Office's msoCTrue (1), msoTriStateMixed (-2) and msoTriStateToggle (-3), so
    /// only true and false can be given.
    /// </summary>
    public enum MsoTriState
    {
        msoTrue = -1,
        msoFalse = 0,
    }

    public enum MsoFileDialogType
    {
        msoFileDialogOpen = 1,
        msoFileDialogSaveAs = 2,
        msoFileDialogFilePicker = 3,
        msoFileDialogFolderPicker = 4,
    }

    public interface CommandBarControl
    {
        bool Enabled { get; set; }
        string Caption { get; set; }
        string Tag { get; set; }
        void Execute();
        void Delete(object Temporary);
    }

    public interface CommandBarControls
    {
        CommandBarControl Add(object Type, object Id, object Parameter, object Before, object Temporary);
    }

    public delegate void _CommandBarButtonEvents_ClickEventHandler(CommandBarButton Ctrl, ref bool CancelDefault);

    public interface CommandBarButton : CommandBarControl
    {
        event _CommandBarButtonEvents_ClickEventHandler Click;
    }

    public interface CommandBar
    {
        CommandBarControls Controls { get; }
        CommandBarControl FindControl(object Type, object Id, object Tag, object Visible, object Recursive);
    }

    public interface CommandBars : IEnumerable
    {
        CommandBar this[object Index] { get; }
    }

    public interface COMAddIn
    {
        string ProgId { get; }
        object Object { get; set; }
        bool Connect { get; set; }
    }

    public interface COMAddIns : IEnumerable
    {
        COMAddIn Item(ref object Index);
    }

    public interface FileDialogFilter
    {
        string Extensions { get; }
        string Description { get; }
    }

    public interface FileDialogFilters : IEnumerable
    {
        int Count { get; }
    }

    public interface FileDialog
    {
        FileDialogFilters Filters { get; }
    }

    public interface DocumentProperty
    {
        string Name { get; }
        object Value { get; set; }
    }
}
