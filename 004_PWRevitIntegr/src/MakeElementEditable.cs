using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Make Element editable command
    /// </summary>
    public class MakeElementEditable : RelinquishAllMine
    {
        // 33792 Changed to WM_ command since does not get events for 2012. 
        public MakeElementEditable() : base(33792, "USE_WM_COMMAND_STRCMD") { }
    }

    /// <summary>
    /// Command handler for Make Workset Editable command
    /// </summary>
    public class MakeWorksetEditable : RelinquishAllMine
    {
        // 33879 Changed to wm_ command
        public MakeWorksetEditable() : base(33879, "USE_WM_COMMAND_STRCMD") { }
    }

    /// <summary>
    /// Command handler for Duplicate View As Dependent command
    /// </summary>
    public class DuplicateViewAsDependent : RelinquishAllMine
    {
        // 35280 Made wm command
        public DuplicateViewAsDependent() : base(35280, "USE_WM_COMMAND_STRCMD") { }
    }

    /// <summary>
    /// Command handler for Delete View command
    /// </summary>
    public class DeleteView : RelinquishAllMine
    {
        // 33246 Made wm command
        public DeleteView() : base(33246, "USE_WM_COMMAND_STRCMD") { }
    }

    /// <summary>
    /// Commmand handler for Rename element command
    /// </summary>
    public class RenameElement : CommandBase
    {
        // 33247 Made WM_ command
        public RenameElement() : base(33247, "USE_WM_COMMAND_STRCMD") { }
    }

    /// <summary>
    /// Command handler for Make Family Element Editable command
    /// </summary>
    public class MakeFamilyElementEditable : RelinquishAllMine
    {
        // 1104 WM_ command
        public MakeFamilyElementEditable() : base(1104, "USE_WM_COMMAND_STRCMD") { }
    }
}
