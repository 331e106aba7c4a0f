// The Execute halves of the registered commands that no copy holds (their bodies were native): the host's own
// command runs, and the add-in's event handlers take the DMS steps that follow it (opening, saving, closing).
// SaveToCentral first hooks its dialog for the document. Commands that derive from these inherit them.
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    public partial class AttachReference
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class DecalTypes
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class EditSharedParametersCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class EditingRequests
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ExportFBX
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ExportIFC
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ExportLayers
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ExportLayersDGN
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ExportToImage
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class FamilyTypesCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class FillPatternsCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class LoadFamilyCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class LoadFamilyGRPCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ManageImages
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ManageLinks
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class MaterialsCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class NewProject
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class NewSheet
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ProjectBrowserSwithCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ProjectParametersCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ReloadFamilyCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ReloadFamilyGRPCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ReloadFrom
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class ReloadLatest
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class RenameElement
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class RenderCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class RevitOptionsCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class SaveAs
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class SaveAsViewMenuCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class SaveToCentral
    {
        public override Result Execute()
        {
            DS.DsDocument dsDoc = Utils.GetActiveDsDocument();
            if (null != dsDoc && !SetHook(dsDoc.DocID))
                return Result.Cancelled;
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class SaveToFamilyCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class SaveToFamilyGRPCmd
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class TransferStandards
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }

    public partial class Worksets
    {
        public override Result Execute() { DoStdCommandHandling(); return Result.Succeeded; }
    }
}
