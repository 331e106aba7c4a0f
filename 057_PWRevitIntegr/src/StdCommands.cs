// The Execute halves of the registered commands that no copy holds (their bodies were native). Most run the host's
// own command, and the add-in's event handlers take the DMS steps that follow it (opening, saving, closing);
// SaveToCentral first hooks its dialog for the document. On a model of the data source the attach commands pick the
// document to link there and show their options dialog (RevitAttachOptionDLG, RevitAttachCADOptionDLG), and the CAD
// exports show RevitExportOptions and put what they write into the model's folder. The commands whose host command
// takes a file in its file dialog pick it in the data source (a group: through RevitLoadFamilyGRP) and run the host's
// command with a hook that puts the file there; the saves of a family or group show RevitGroupSaveTo and put the file
// the host saved into the data source folder picked there; Reload From and Save As go through DS's dialogs.
// Commands that derive from these inherit them.
#region Namespaces

using System;
using System.Collections.Generic;
using System.IO;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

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

            //the reference is the link's type, which stands for the file
            Document pDoc = Utils.GetCurrentDocument();
            Element pLink = pDoc.GetElement(id);
            oMasterDoc.AttachReference(oLinkDoc, RevitLinks.GetElementID(pDoc.GetElement(pLink.GetTypeId()) ?? pLink), IsOverlay());
            return Result.Succeeded;
        }

        //The filter of the link dialog: the command's link extensions, the models for a model link
        protected string GetLinkFilter()
        {
            if (null == LinkExtensions)
                return DS.LocalizedStrings.RVTExt;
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

    #region commands with a file dialog of the host

    public partial class CommandBase
    {
        //The hook that fills the host's file dialog of the command's host command
        private unsafe HookHandlerBase* m_pHostFileDialogHook;

        //The folder of the data source a family or group is saved into, and the folder the host saves it in first
        private string m_sSaveToFolder;
        private string m_sSavedFileFolder;

        //The host's command runs with the file (and the check boxes' states) put into its file dialog (a group to
        //load: its Load as Group dialog)
        protected unsafe void DoStdCommandHandling(string sFileName, Dictionary<int, bool> checkBoxes, bool bLoadGroup)
        {
            NativeHooks.Free(m_pHostFileDialogHook);
            if (bLoadGroup)
                m_pHostFileDialogHook = (HookHandlerBase*)NativeHooks.NewFileLoadGRPHook();
            else
                m_pHostFileDialogHook = (HookHandlerBase*)NativeHooks.NewFileDialogHook();
            NativeHooks.SetFileDialogInput(m_pHostFileDialogHook, sFileName, checkBoxes);
            NativeHooks.SetHook(m_pHostFileDialogHook);
            DoStdCommandHandling();
        }

        //Saves the family (or group) of the active model picked in the add-in's dialog into the folder of the data
        //source picked there (the model's folder until another is picked): the host's command saves it, selected in
        //the host, into a temporary folder typed into its file dialog, and from there it goes into the data source
        //once the host ran the command. Save to disk (or nothing to save): the host's command
        protected Result SaveToLibrary(bool bSaveGroup)
        {
            Document pDoc = Utils.GetCurrentDocument();
            List<Element> items = new List<Element>();
            string sItems = "";
            if (null != pDoc)
            {
                foreach (Element pElem in new FilteredElementCollector(pDoc).OfClass(bSaveGroup ? typeof(Group) : typeof(Family)))
                {
                    items.Add(pElem);
                    sItems += pElem.Name + ";";
                }
            }
            if (0 == items.Count)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            using (RevitGroupSaveTo dlg = new RevitGroupSaveTo())
            {
                DS.DsDocument oDoc = Utils.GetActiveDsDocument();
                if (null != oDoc)
                    dlg.SetSelectedFolderID(DS.DocStorage.Instance.GetFolderODMAID(Path.GetDirectoryName(oDoc.WorkDirFilePath)));
                DS.ErrStatus res = dlg.ShowSaveToDialog(bSaveGroup ? Constants.ProjectFileExtension : Constants.FamilyFileExtension, sItems, 0, bSaveGroup, false);
                if (DS.ErrStatus.Explore == res)
                {
                    DoStdCommandHandling();
                    return Result.Succeeded;
                }
                if (DS.ErrStatus.OK != res)
                    return Result.Cancelled;

                m_sSaveToFolder = DS.DocStorage.Instance.GetFolderPath(dlg.GetSelectedFolderID());
                m_sSavedFileFolder = DS.DocStorage.Instance.TempDirectory();
                List<ElementId> ids = new List<ElementId>();
                ids.Add(items[dlg.GroupToSaveIndex()].Id);
                RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Selection.SetElementIds(ids);
                DoStdCommandHandling(Path.Combine(m_sSavedFileFolder, dlg.GetBaseFileName()), null, false);
            }

            //a posted host command runs later: the file goes into the data source at the host's next idle moment
            if (0 == Directory.GetFiles(m_sSavedFileFolder).Length)
            {
                RevitPlugin.Instance.GetUIApplication().Idling += new EventHandler<IdlingEventArgs>(SavedFileHandler);
                return Result.Succeeded;
            }
            return ExportSavedFile() ? Result.Succeeded : Result.Failed;
        }

        //The host is idle after its command saved the family or group: it goes into the data source
        private void SavedFileHandler(object sender, IdlingEventArgs e)
        {
            RevitPlugin.Instance.GetUIApplication().Idling -= new EventHandler<IdlingEventArgs>(SavedFileHandler);
            ExportSavedFile();
        }

        private bool ExportSavedFile()
        {
            bool bExported = DS.DocStorage.Instance.ExportFolder(m_sSavedFileFolder, m_sSaveToFolder);
            Directory.Delete(m_sSavedFileFolder, true);
            return bExported;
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
        //The shared parameter file, where it is a document of the data source, is brought up to date first
        public override Result Execute()
        {
            Utils.UpdateSharedParametersFile(false);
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
        //The group is picked in the data source and shown in the add-in's load dialog; the host's command loads it,
        //its Load as Group dialog given the document's copy and the dialog's options (attached details, levels,
        //grids: items 2622, 2621, 2604). Picked on disk: the host's command
        public override Result Execute()
        {
            DS.DsDocument oDoc = null;
            DS.ErrStatus res = DS.DocStorage.Instance.OpenFileDialog(ref oDoc, true, DS.LocalizedStrings.GeneralDlgTitle,
                DS.LocalizedStrings.RVTExt);
            if (DS.ErrStatus.OpenFromDisk == res)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }
            if (DS.ErrStatus.OK != res)
                return Result.Cancelled;

            using (RevitLoadFamilyGRP dlg = new RevitLoadFamilyGRP())
            {
                Document pDoc = Utils.GetCurrentDocument();
                if (DS.ErrStatus.OK != dlg.ShowLoadDialog(oDoc, null != pDoc && pDoc.IsFamilyDocument))
                    return Result.Cancelled;
                Dictionary<int, bool> options = new Dictionary<int, bool>();
                options.Add(2622, dlg.IsIncludeAttachedDetails());
                options.Add(2621, dlg.IsIncludeLevels());
                options.Add(2604, dlg.IsIncludeGrids());
                DoStdCommandHandling(oDoc.AppFilePath, options, true);
                return Result.Succeeded;
            }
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
        //The family file is picked in the data source; the host's command reloads the family from its copy, typed
        //into its file dialog. Picked on disk: the host's command
        public override Result Execute()
        {
            DS.DsDocument oDoc = null;
            DS.ErrStatus res = DS.DocStorage.Instance.OpenFileDialog(ref oDoc, true, DS.LocalizedStrings.GeneralDlgTitle,
                DS.LocalizedStrings.FamilyTemplateDescr + " (*" + Constants.FamilyFileExtension + ")");
            if (DS.ErrStatus.OpenFromDisk == res)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }
            if (DS.ErrStatus.OK != res)
                return Result.Cancelled;
            DoStdCommandHandling(oDoc.AppFilePath, null, false);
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
        //The link selected in a model of the data source is reloaded from the document picked in the data source
        //to replace it, which becomes the model's reference there; anything else, the host's command
        public override Result Execute()
        {
            DS.DsDocument oMasterDoc = Utils.GetActiveDsDocument();
            Document pDoc = Utils.GetCurrentDocument();
            LinkElementType pLink = null;
            if (null != oMasterDoc)
            {
                foreach (ElementId id in RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Selection.GetElementIds())
                {
                    Element pElem = pDoc.GetElement(id);
                    pLink = (pElem as LinkElementType) ?? (pDoc.GetElement(pElem.GetTypeId()) as LinkElementType);
                }
            }
            if (null == pLink || null == pLink.ExternalFile)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }

            string sLinkPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(pLink.GetPath());
            DS.DsDocument oLinkDoc = null;
            DS.ErrStatus res = DS.DocStorage.Instance.SelectLinkToReplace(ref oLinkDoc, oMasterDoc.AppFilePath, sLinkPath, "");
            if (DS.ErrStatus.OpenFromDisk == res)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }
            if (DS.ErrStatus.OK != res)
                return Result.Cancelled;
            RevitPlugin.Instance.RelinkReference(oMasterDoc, pLink, oLinkDoc);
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
        //The model is saved as a new document of the data source, named in the client's Save As dialog, which takes
        //the model's references; to disk, the host's command
        public override Result Execute()
        {
            Document pDoc = Utils.GetCurrentDocument();
            DS.DsDocument oDoc = Utils.GetActiveDsDocument();
            DS.DsDocument oNewDoc = null;
            DS.ErrStatus res = DS.ErrStatus.OpenFromDisk;
            if (null != pDoc)
                res = DS.DocStorage.Instance.SaveAsDialog(ref oNewDoc, pDoc.PathName, pDoc.IsWorkshared, DS.LocalizedStrings.GeneralDlgTitle, GetSaveAsFilter());
            if (DS.ErrStatus.OpenFromDisk == res)
            {
                DoStdCommandHandling();
                return Result.Succeeded;
            }
            if (DS.ErrStatus.OK != res)
                return Result.Cancelled;

            SaveAsOptions options = new SaveAsOptions();
            options.OverwriteExistingFile = true;
            pDoc.SaveAs(oNewDoc.AppFilePath, options);
            oNewDoc.AppID = Utils.GetDocumentID(pDoc);
            oNewDoc.UpdateServerCopy(false, DS.ARecType.None);
            if (null != oDoc)
                oDoc.SynchronizeReferencesAfterSaveAs(RevitPlugin.GetLinks(pDoc), oNewDoc);
            return Result.Succeeded;
        }

        //The filter of the Save As dialog: the files of the command's document type
        private string GetSaveAsFilter()
        {
            switch (SaveAsDocumentType())
            {
                case DS.DocType.Family:
                    return DS.LocalizedStrings.FamilyTemplateDescr + " (*" + Constants.FamilyFileExtension + ")";
                case DS.DocType.ProjTemplate:
                    return DS.LocalizedStrings.TemplateDescr + " (*" + Constants.ProjectTemplateFileExtension + ")";
                default:
                    return DS.LocalizedStrings.ProjectDescr + " (*" + Constants.ProjectFileExtension + ")";
            }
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
            return SaveToLibrary(false);
        }
    }

    public partial class SaveToFamilyGRPCmd
    {
        public override Result Execute()
        {
            return SaveToLibrary(m_bSaveGroup);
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
