// The Execute halves of the registered commands that no copy holds (their bodies were native). Most run the host's
// own command, and the add-in's event handlers take the DMS steps that follow it (opening, saving, closing);
// SaveToCentral first hooks its dialog for the document. On a model of the data source the attach commands pick the
// document to link there and show their options dialog (RevitAttachOptionDLG, RevitAttachCADOptionDLG), and the CAD
// exports show RevitExportOptions and put what they write into the model's folder. Commands that derive from these
// inherit them.
#region Namespaces

using System.Collections.Generic;
using System.IO;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

#endregion

namespace PWRevitIntegr
{
    #region attach commands

    public partial class AttachReference
    {
        //The document to link is picked in the data source and attached with the options of the dialog
        public override Result Execute()
        {
            DS.DsDocument oMasterDoc = Utils.GetActiveDsDocument();
            DS.DsDocument oLinkDoc = null;
            DS.ErrStatus res = DS.ErrStatus.OpenFromDisk;
            if (null != oMasterDoc)
                res = DS.DocStorage.Instance.SelectReferenceToAttach(oMasterDoc.WorkDirFilePath, ref oLinkDoc, LinkType, !IsLink(),
                    DS.LocalizedStrings.SelectLinkTitle, GetLinkFilter(), "", true);

            if (DS.ErrStatus.OpenFromDisk == res)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }
            ElementId id = null;
            if (DS.ErrStatus.OK == res)
                id = AttachDocument(Utils.GetCurrentDocument(), oLinkDoc);
            if (null == id)
                return Result.Cancelled;

            oMasterDoc.AttachReference(oLinkDoc, RevitLinks.GetElementID(Utils.GetCurrentDocument().GetElement(id)), IsOverlay());
            return Result.Succeeded;
        }

        //The filter of the link dialog: the command's link extensions, the models for a model link
        protected string GetLinkFilter()
        {
            if (null == LinkExtensions)
                return DS.LocalizedStrings.RVTExt + " (*" + Constants.ProjectFileExtension + ")";
            string sFilter = "";
            foreach (string sExt in LinkExtensions)
                sFilter += (0 == sFilter.Length ? "" : ";") + "(*" + sExt + ")";
            return sFilter;
        }

        //Shows the attach dialog for the document and links it into the model; null when cancelled
        protected virtual ElementId AttachDocument(Document pDoc, DS.DsDocument oLinkDoc)
        {
            using (RevitAttachOptionDLG dlg = new RevitAttachOptionDLG(oLinkDoc, m_bDisableManualPositioning))
            {
                if (DS.ErrStatus.OK != dlg.ShowAttachRvtLinkDialog())
                    return null;

                ModelPath path = ModelPathUtils.ConvertUserVisiblePathToModelPath(oLinkDoc.AppFilePath);
                using (Transaction t = new Transaction(pDoc, DS.LocalizedStrings.SelectLinkTitle))
                {
                    t.Start();
                    ElementId typeId = RevitLinkType.Create(pDoc, path, new RevitLinkOptions(false)).ElementId;
                    ElementId id = RevitLinkInstance.Create(pDoc, typeId, GetPlacement(dlg.GetPositioningState())).Id;
                    t.Commit();
                    return id;
                }
            }
        }

        //The placement of the dialogs' automatic positionings (center to center, origin to origin, shared
        //coordinates); a manual one starts at the origin
        protected static ImportPlacement GetPlacement(int iPositioning)
        {
            ImportPlacement[] placements = { ImportPlacement.Centered, ImportPlacement.Origin, ImportPlacement.Shared };
            return iPositioning < placements.Length ? placements[iPositioning] : ImportPlacement.Origin;
        }
    }

    public partial class AttachCadReference
    {
        //Shows the CAD attach dialog for the document and links (or imports) it into the view picked there
        protected override ElementId AttachDocument(Document pDoc, DS.DsDocument oLinkDoc)
        {
            List<View> views = new List<View>();
            string sPlaceAtItems = "";
            foreach (View pView in new FilteredElementCollector(pDoc).OfClass(typeof(View)))
            {
                views.Add(pView);
                sPlaceAtItems += (0 == sPlaceAtItems.Length ? "" : ";") + pView.Name;
            }
            using (RevitAttachCADOptionDLG dlg = new RevitAttachCADOptionDLG(oLinkDoc, sPlaceAtItems, IsLink(), m_bDisableManualPositioning))
            {
                if (DS.ErrStatus.OK != dlg.ShowAttachCADLinkDialog())
                    return null;

                DWGImportOptions options = new DWGImportOptions();
                options.Placement = GetPlacement(dlg.GetPositioningState());
                options.ColorMode = (ImportColorMode)dlg.GetColorState();
                options.Unit = (ImportUnit)dlg.GetImportUnitsState();
                options.ThisViewOnly = dlg.IsCurrentViewOnly();
                options.OrientToView = dlg.IsOrientToView();
                options.AutoCorrectAlmostVHLines = dlg.IsCorrectLines();
                View pView = dlg.IsCurrentViewOnly() || dlg.GetPlaceAtIndex() < 0 ? pDoc.ActiveView : views[dlg.GetPlaceAtIndex()];

                ElementId id;
                using (Transaction t = new Transaction(pDoc, DS.LocalizedStrings.SelectLinkTitle))
                {
                    t.Start();
                    bool bDone = IsLink() ? pDoc.Link(oLinkDoc.AppFilePath, options, pView, out id) : pDoc.Import(oLinkDoc.AppFilePath, options, pView, out id);
                    t.Commit();
                    return bDone ? id : null;
                }
            }
        }
    }

    public partial class AttachDWFReference
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    #endregion

    #region export commands

    public partial class ExportCAD
    {
        //Exports the active view of a model of the data source to the model's folder there, through the export
        //options dialog; to disk, the host's own command
        public override Result Execute()
        {
            DS.DsDocument oDoc = Utils.GetActiveDsDocument();
            Document pDoc = Utils.GetCurrentDocument();
            if (null == oDoc || null == pDoc.ActiveView)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            using (RevitExportOptions dlg = new RevitExportOptions())
            {
                string sFolderID = DS.DocStorage.Instance.GetFolderODMAID(Path.GetDirectoryName(oDoc.WorkDirFilePath));
                DS.ErrStatus res = dlg.ShowExportDialog(sFolderID, pDoc.Title, m_etType);
                if (DS.ErrStatus.OpenFromDisk == res)
                    DoStdCommandHandling();
                if (DS.ErrStatus.OK != res)
                    return DS.ErrStatus.OpenFromDisk == res ? Result.Succeeded : Result.Cancelled;

                string sTempFolder = DS.DocStorage.Instance.TempDirectory();
                ICollection<ElementId> views = new List<ElementId> { pDoc.ActiveView.Id };
                Export(pDoc, sTempFolder, dlg.GetBaseFileName(), views, (ExportType)dlg.FormatIndex(), !dlg.IsXrefViewsOnSheets());
                if (!DS.DocStorage.Instance.ExportFolder(sTempFolder, DS.DocStorage.Instance.GetFolderPath(dlg.GetSelectedFolderID())))
                    return Result.Failed;
                return Result.Succeeded;
            }
        }

        //Writes the views in the format; views on sheets merged unless they go as external references
        private static bool Export(Document pDoc, string sFolder, string sName, ICollection<ElementId> views, ExportType etType, bool bMergedViews)
        {
            switch (etType)
            {
                case ExportType.DXF:
                    return pDoc.Export(sFolder, sName, views, new DXFExportOptions { MergedViews = bMergedViews });
                case ExportType.DGN:
                    return pDoc.Export(sFolder, sName, views, new DGNExportOptions { MergedViews = bMergedViews });
                case ExportType.SAT:
                    return pDoc.Export(sFolder, sName, views, new SATExportOptions());
                default:
                    return pDoc.Export(sFolder, sName, views, new DWGExportOptions { MergedViews = bMergedViews });
            }
        }
    }

    public partial class ExportFBX
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ExportIFC
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ExportLayers
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ExportLayersDGN
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ExportToImage
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    #endregion

    #region commands run by the host

    public partial class DecalTypes
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class EditSharedParametersCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class EditingRequests
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class FamilyTypesCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class FillPatternsCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class LoadFamilyCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class LoadFamilyGRPCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ManageImages
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ManageLinks
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class MaterialsCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class NewProject
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class NewSheet
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ProjectBrowserSwithCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ProjectParametersCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ReloadFamilyCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ReloadFamilyGRPCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ReloadFrom
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class ReloadLatest
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class RenameElement
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class RenderCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class RevitOptionsCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class SaveAs
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class SaveAsViewMenuCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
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
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class SaveToFamilyGRPCmd
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class TransferStandards
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    public partial class Worksets
    {
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    #endregion
}
