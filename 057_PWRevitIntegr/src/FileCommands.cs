#region Namespaces

using System;
using System.Collections;
using System.Windows.Forms;



using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

#endregion // Namespaces

namespace PWRevitIntegr
{
    #region Class SimpleRevitCmd
    /// <summary>
    /// Customized Revit command class for the commands with native revit behavior
    /// </summary>
    ///
    public class SimpleRevitCmd : CommandBase
    {
        //The document type for command

        protected DS.DocType m_DocType;


        //The constructor with associated WM command message
        public SimpleRevitCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            //No difference for the command unless regirestyring it via data driven registry
            m_DocType = DS.DocType.Other;
        }
    }
    #endregion

    //////////////////////////////////////////////////////////
    ///
    #region new project commands

    //Object for state of NEW PROJECT command
    public partial class NewProject : CommandBase
    {
        public NewProject()
            : base(33179, "ID_FILE_NEW_CHOOSE_TEMPLATE")
        {
        }
    }

    #endregion

    #region open/close project/family commands

    public partial class OpenRevitFileCmd : CommandBase
    {
        //Use path for external calls
        public static string FilePathToOpen
        {
            get { return m_sFilePathToOpen; }
        }


        //Public methods

        //The constructor with associated WM command message
        public OpenRevitFileCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }
        //The constructor with associated WM command message
        public OpenRevitFileCmd()
            : base(57601, "ID_REVIT_FILE_OPEN") { }

        //The dialog type to assign for the command 
        protected virtual DS.OpenDlgType GetOpenDlgType()
        {
            return DS.OpenDlgType.All;
        }

        //We need to store this data since no native command arguments available
        //Command should access it then
        protected static string m_sFilePathToOpen = "";
    }

    //Object for state of OPEN PROJECT command
    public class OpenProjectFileCmd : OpenRevitFileCmd
    {
        //Public methods

        public OpenProjectFileCmd()
            : base(59800, "ID_APPMENU_PROJECT_OPEN") { }
        //The dialog type to assign for the command 
        protected override DS.OpenDlgType GetOpenDlgType()
        {
            return DS.OpenDlgType.Project;
        }
    }

    //Object for state of OPEN FAMILY command
    public class OpenFamilyFileCmd : OpenRevitFileCmd
    {
        //Public methods

        public OpenFamilyFileCmd()
            : base(35365, "ID_FAMILY_OPEN") { }

        //The dialog type to assign for the command 
        protected override DS.OpenDlgType GetOpenDlgType()
        {
            return DS.OpenDlgType.Family;
        }
    }

    #endregion // open/close project/family commands

    #region save project/family commands

    //Object for state of SAVE command
    public partial class SaveCmd : CommandBase
    {
        // Public methods

        //The constructor with associated WM command message
        public SaveCmd()
            : base(57603, "ID_REVIT_FILE_SAVE") { }
    }

    #endregion // save project/family commands

    #region load family commands

    //Object for state of LOAD FAMILY command - hook for Open Dialog to load family
    public partial class LoadFamilyCmd : CommandBase, IDisposable
    {
        //Pointer for family select dialog hook
        private unsafe SelectFamilyDlgHookHandler* m_pSelectFamilyDlgHook;

        //Public methods

        public unsafe LoadFamilyCmd()
            : base(32984, "ID_FAMILY_LOAD")
        {

            //Library family...this is new since R2012
            m_pSelectFamilyDlgHook = NativeHooks.NewSelectFamilyDlgHook();
        }

        //Class destructor
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DestroySelectFamilyHook();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    //LOAD FAMILY dialog based command
    //The limitation is that the family file is NOT ACCESSIBLE
    //It is recommended to use the LoadFamilyCmd command
    //instead
    public partial class LoadFamilyGRPCmd : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public LoadFamilyGRPCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }
        //The constructor with associated WM command message
        public LoadFamilyGRPCmd()
            : base(33695, "ID_LOAD_GROUP")
        {
        }
    }
    #endregion // load family commands

    #region save to family commands
    //Object for state of SAVE TO FAMILY command
    public partial class SaveToFamilyCmd : CommandBase
    {
        //The constructor with associated WM command message
        public SaveToFamilyCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }

        //Save to family command/property
        public SaveToFamilyCmd()
            : base(33912, "USE_WM_COMMAND_STRCMD") { }
    }

    //RELOAD FAMILY from the project command
    //The limitation is that the family file is NOT ACCESSIBLE
    //It is recommended to use the LoadFamilyCmd command
    //instead
    public partial class ReloadFamilyCmd : CommandBase
    {
        //Public methods

        //Reload family command/property
        public ReloadFamilyCmd()
            : base(782, "USE_WM_COMMAND_STRCMD")
        {
        }
    }

    //Class SaveToFamilyGRPCmd
    //The limitation is that the family file is NOT ACCESSIBLE
    //It is recommended to use the LoadFamilyCmd/SaveToFamilyCmd command pair
    //instead
    public partial class SaveToFamilyGRPCmd : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public SaveToFamilyGRPCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }

        //Save to family group command/property
        public SaveToFamilyGRPCmd()
            : base(33696, "USE_WM_COMMAND_STRCMD")
        {
            //Determines when save as family available and when save as group
            m_bSaveGroup = true;
        }

        //The parameters of command
        protected bool m_bSaveGroup;
    }

    //RELOAD FAMILY GROUP from the project command
    //The limitation is that the family file is NOT ACCESSIBLE
    //It is recommended to use the LoadFamilyCmd command
    //instead
    public partial class ReloadFamilyGRPCmd : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public ReloadFamilyGRPCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }
        //Reload family command/property
        public ReloadFamilyGRPCmd()
            : base(WindowMessages.ID_RELOAD_FAMILYGRP, "ID_RELOAD_FAMILYGRP")
        {
        }
    }

    //Object for state of SAVE AS VIEW command
    public partial class SaveAsViewMenuCmd : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public SaveAsViewMenuCmd() : base(42312, "ID_SAVE_VIEWS_TO_FILE") { }
    }
    #endregion // save to family commands

    #region save as commands

    public partial class SaveAs : CommandBase
    {
        //Virtual function to return document types

        protected virtual DS.DocType SaveAsDocumentType()
        {
            return Utils.GetActiveDocumentType();
        }

        //Public methods

        //The constructor with associated WM command message
        public SaveAs(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }
        //The command Id for SaveAs command
        //Is being absent ... Non equal IDs are being returned as command ids
        public SaveAs()
            : base(57604, "") { }
    }

    //Object for state of SAVE PROJECT AS command
    public class SaveAsProject : SaveAs
    {
        //This function returns document storage type
        protected override DS.DocType SaveAsDocumentType()
        {
            return DS.DocType.Project;
        }
    }

    //Object for state of SAVE FAMILY AS command
    public class SaveAsFamily : SaveAs
    {
        //This function returns document storage type
        protected override DS.DocType SaveAsDocumentType()
        {
            return DS.DocType.Family;
        }
    }

    //Object for state of SAVE TEMPLATE AS command
    public class SaveAsTemplate : SaveAs
    {
        //This function returns document storage type
        protected override DS.DocType SaveAsDocumentType()
        {
            return DS.DocType.ProjTemplate;
        }
    }

    #endregion // save as commands
    #region file commands

    //Command based on save to file central dialog
    public partial class SaveToCentral : CommandBase, IDisposable
    {
        private unsafe SaveToCentralHookHandler* hook;

        public SaveToCentral(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId) { }

        public virtual unsafe SaveToCentralHookHandler* GetHook()
        {
            return hook;
        }

        //Class destructor
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DestroyCentralHook();
            }
            else
            {
                FinalizeCentralHook();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    public partial class ReloadLatest : CommandBase
    {
        public ReloadLatest()
            : base(1729, "ID_WORKSETS_RELOAD_LATEST")
        {
            //Flag for DLL to use for relinquish command - to not sync with central file
            RevitPlugin.Instance.ReloadRunFromSync = false;
        }
    }

    public class SyncWithCentral : SaveToCentral
    {
        public override bool SetHook(long lDocID)
        {
            RevitPlugin.Instance.SyncOnEvent = false;

            return Utils.UpdateCentralFile_Before(lDocID);
        }
    }

    //Command based on revit link attachment dialog
    public partial class AttachReference : CommandBase, IDisposable
    {
        //Public methods

        //The constructor with associated WM command message
        public unsafe AttachReference(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            //Init the dialog hook
            m_pRvtRefAttachHook = null;

            m_bIsLink = true;
            m_bDisableManualPositioning = false;
        }

        public virtual bool IsLink()
        {
            return m_bIsLink;
        }
        public virtual bool IsOverlay()
        {
            return m_bIsOverlay;
        }

        public virtual DS.DocType LinkType
        {
            get { return DS.DocType.RVTLink; }
        }

        public virtual void DisableManualPositioning(bool bNewValue)
        {
            m_bDisableManualPositioning = bNewValue;
        }

        //The link file extensions used by the given link command
        protected virtual ArrayList LinkExtensions
        {
            get { return this.m_alExt; }
        }

        //Class destructor
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DestroyRvtRefHook();
            }
            else
            {
                FinalizeRvtRefHook();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        //Attachment dialog hook
        private unsafe FileRVTRefHookHandler* m_pRvtRefAttachHook;

        //Link parameters
        protected bool m_bIsLink;

        protected bool m_bIsOverlay;

        //if TRUE omits the placement details during the linking operation...
        protected bool m_bDisableManualPositioning;
        protected ArrayList m_alExt;
    }
    #endregion // file commands

    #region reload commands
    
    //Command for Reload From command
    //AttachDlgCommand would be a more effective shortcut for this command
    public partial class ReloadFrom : CommandBase
    {
        public ReloadFrom()
            : base(1386, "USE_WM_COMMAND_STRCMD")
        {
        }
    }
    #endregion

    #region commands based on cad reference attachment dialog
    
    //Command based on cad reference attachment dialog
    public partial class AttachCadReference : AttachReference
    {
        //Public methods

        //The constructor with associated WM command message
        public unsafe AttachCadReference(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            bool bInitialized = false;
            try
            {
                //Revit commands DO have a single 'link extension', instead VARIOUS extensions could be used
                m_alExt = new ArrayList(0);
                m_alExt.Add(Constants.DWGExtension.ToLower());
                m_alExt.Add(Constants.DXFExtension.ToLower());
                m_alExt.Add(Constants.DGNExtension.ToLower());
                m_alExt.Add(Constants.SATExtension.ToLower());
                m_alExt.Add(Constants.SKPExtension.ToLower());

                //Init the dialog hook
                m_pCadRefHook = NativeHooks.NewCadReferenceAttachHook();

                m_bIsOverlay = false;
                bInitialized = true;
            }
            finally
            {
                //Release the base resources if the initialization failed
                if (!bInitialized)
                    base.Dispose(true);
            }
        }
        //The constructor with associated WM command message
        public unsafe AttachCadReference()
            : base(32961, "ID_FILE_CADFORMAT_LINK")
        {
            bool bInitialized = false;
            try
            {
                //Revit commands DO have a single 'link extension', instead VARIOUS extensions could be used
                m_alExt = new ArrayList(0);
                m_alExt.Add(Constants.DWGExtension.ToLower());
                m_alExt.Add(Constants.DXFExtension.ToLower());
                m_alExt.Add(Constants.DGNExtension.ToLower());
                m_alExt.Add(Constants.SATExtension.ToLower());
                m_alExt.Add(Constants.SKPExtension.ToLower());

                //Init the dialog hook
                m_pCadRefHook = NativeHooks.NewCadReferenceAttachHook();

                m_bIsOverlay = false;
                bInitialized = true;
            }
            finally
            {
                //Release the base resources if the initialization failed
                if (!bInitialized)
                    base.Dispose(true);
            }
        }

        public override DS.DocType LinkType
        {
            get { return DS.DocType.CADLink; }
        }

        //Command class destructor
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    //Clean the hook if's set
                    DestroyCadRefHook();
                }
                finally
                {
                    //Destructor
                    base.Dispose(true);
                }
            }
            else
            {
                try
                {
                    FinalizeCadRefHook();
                }
                finally
                {
                    //Destructor
                    base.Dispose(false);
                }
            }
        }

        //Attachment dialog hook
        private protected unsafe CadReferenceAttachHookHandler* m_pCadRefHook;
    }
    #endregion

    #region commands based on dwf reference attachment dialog
    //Command DWF reference attachment 
    public partial class AttachDWFReference : AttachReference
    {
        //Public methods

        //The constructor with associated WM command message
        public unsafe AttachDWFReference(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            bool bInitialized = false;
            try
            {
                //Revit commands DO have a single 'link extension', instead VARIOUS extensions could be used
                m_alExt = new ArrayList(0);
                m_alExt.Add(Constants.DWFExtension.ToLower());
                m_alExt.Add(Constants.DWFXExtension.ToLower());
                
                //Init the dialog hook
                m_pDWFRefAttachHook = NativeHooks.NewFileDialogHook();

                m_bIsOverlay = false;
                bInitialized = true;
            }
            finally
            {
                //Release the base resources if the initialization failed
                if (!bInitialized)
                    base.Dispose(true);
            }
        }
        //The constructor with associated WM command message
        public unsafe AttachDWFReference()
            : base(3401, "ID_MARKUPS_LOAD")
        {
            bool bInitialized = false;
            try
            {
                //Revit commands DO have a single 'link extension', instead VARIOUS extensions could be used
                m_alExt = new ArrayList(0);
                m_alExt.Add(Constants.DWFExtension.ToLower());
                m_alExt.Add(Constants.DWFXExtension.ToLower());
                
                //Init the dialog hook
                m_pDWFRefAttachHook = NativeHooks.NewFileDialogHook();

                m_bIsOverlay = false;
                bInitialized = true;
            }
            finally
            {
                //Release the base resources if the initialization failed
                if (!bInitialized)
                    base.Dispose(true);
            }
        }

        public override DS.DocType LinkType
        {
            get { return DS.DocType.MarkupLink; }
        }

        //Class destructor
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    //Clean the hook if's set
                    DestroyDWFRefHook();
                }
                finally
                {
                    //Destructor
                    base.Dispose(true);
                }
            }
            else
            {
                try
                {
                    FinalizeDWFRefHook();
                }
                finally
                {
                    //Destructor
                    base.Dispose(false);
                }
            }
        }

        //Attachment dialog hook
        private unsafe FileDialogHookHandler* m_pDWFRefAttachHook;
    }

    //Attach IFC Reference
    public class AttachIFCReference : AttachDWFReference
    {
        public AttachIFCReference()
            : base(35853, "ID_IFC_LINK")
        {
            //The IFC files replace the markup extensions of the base command
            m_alExt = new ArrayList(0);
            m_alExt.Add(Constants.IFCExtension.ToLower());
            m_alExt.Add(Constants.IFCZipExtension.ToLower());
            m_alExt.Add(Constants.IFCXMLExtension.ToLower());
        }

        public override DS.DocType LinkType
        {
            get { return DS.DocType.IFC; }
        }
    }

    #endregion

    ///////
    //Link management
    //Manage links dialog visibility

    //Object for state of manage external links command
    public partial class ManageLinks : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public ManageLinks() : base(33279, "ID_LINKED_DWG") { }
    }
    #region print command
    
    //The print
    public partial class PrintFile : CommandBase, IDisposable
    {
        //Print dialog hook
        private unsafe PrintHookHandler* m_pPrintHookHandler;

        //Public methods

        public unsafe PrintFile()
            : base(57607, "ID_REVIT_FILE_PRINT")
        {
            //Init the dialog hook
            m_pPrintHookHandler = NativeHooks.NewPrintHook();
        }

        //Class destructor
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                //Clean the hook if's set
                DestroyPrintHook();
            }
            else
            {
                FinalizePrintHook();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
    #endregion

    #region export commands

    //Command based on "Export -> CAD Formats" group
    //Parameters for the export CAD type command
    public partial class ExportCAD : CommandBase
    {
        //This is a member variable to store export type

        protected ExportType m_etType;


        //The constructor
        public ExportCAD(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            //Init the export parameters with no explicit variables
            m_etType = ExportType.DWG;
        }
    }

    //Command for exporting to IFC (Industry Foundation Classes) format
    public partial class ExportIFC : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public ExportIFC() : base(3278, "ID_EXPORT_IFC") { }
    }
    public partial class ExportFBX : CommandBase
    {
        //This is a member variable to store export type

        protected ExportType m_etType;

        //The constructor
        public ExportFBX(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            //Init the export parameters with no explicit variables
            m_etType = ExportType.FBX;
        }
        public ExportFBX()
            : base(35350, "ID_EXPORT_FBX")
        {
            //Init the export parameters with no explicit variables
            m_etType = ExportType.FBX;
        }
    }

    //Command for exporting current view image dialog
    public partial class ExportToImage : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public ExportToImage() : base(33838, "ID_FILE_PRINT_TO_IMAGE") { }
    }

    //This is not an export command , but can be handled by export commands handler
    //Command based "Export room area" report command
    public class ExportRoomArea : CommandBase
    {
        public ExportRoomArea()
            : base(3125, "ID_ROOM_AREA_REPORT")
        {
        }
    }

    //Command for the dialog to open for managing the worksets
    public partial class Worksets : CommandBase
    {
        public Worksets() : base(33460, "ID_SETTINGS_PARTITIONS") { }
    }

    //Command for the dialog to open for processing of 'relinquish' requests
    public partial class EditingRequests : CommandBase
    {
        public EditingRequests() : base(33911, "ID_WORKSET_EDITING_REQUESTS") { }
    }

    //Command to relinquish all mine
    public partial class RelinquishAllMine : CommandBase
    {
        //The command state
        private DS.ErrStatus m_CommandResult;
        private bool m_bRunFromDlg;

        //Base class constructor
        public RelinquishAllMine(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            //Init the command state
            m_CommandResult = DS.ErrStatus.ErrStatus_Undefined;
            m_bRunFromDlg = false;
        }

        public RelinquishAllMine()
            : base(3363, "ID_RELINQUISH_ALL_MINE")
        {
            //Init the command state
            m_CommandResult = DS.ErrStatus.ErrStatus_Undefined;
            m_bRunFromDlg = false;
        }

        //The property to be updated manualy in the functionality
        public DS.ErrStatus CommandResult
        {
            get { return m_CommandResult; }
        }
        public bool IsRunFromDlg
        {
            get { return m_bRunFromDlg; }
            set { m_bRunFromDlg = value; }
        }
    }

    //Command to export layers setup command
    public partial class ExportLayers : CommandBase
    {
        //Public methods
        public ExportLayers() : base(33251, "ID_SETTINGS_EXPORT_SETUPS_DWGDXF") { }
    }

    //Command to export layers setup command
    public partial class ExportLayersDGN : CommandBase
    {
        //Public methods

        //The constructor with associated WM command message
        public ExportLayersDGN(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            m_bIsImport = false;
            m_bIsIFCFile = false;
        }

        public ExportLayersDGN()
            : base(33452, "ID_SETTINGS_EXPORT_SETUPS_DGN")
        {
            m_bIsImport = false;
            m_bIsIFCFile = false;
        }

        protected bool m_bIsImport;
        protected bool m_bIsIFCFile;
    }

    #endregion

    #region create/edit family commands

    //Command to Make Element Editable
    public class MakeElementEditable : RelinquishAllMine
    {
        public MakeElementEditable()
            : base(33792, "USE_WM_COMMAND_STRCMD")
        { }
    }

    //Command to Make Workset Editable
    public class MakeWorksetEditable : RelinquishAllMine
    {
        public MakeWorksetEditable()
            : base(33879, "USE_WM_COMMAND_STRCMD")
        { }
    }

    //Command to Duplicate as Dependent
    public class DuplicateViewAsDependent : RelinquishAllMine
    {
        public DuplicateViewAsDependent()
            : base(35280, "USE_WM_COMMAND_STRCMD")
        { }
    }

    //Command to Delete View
    public class DeleteView : RelinquishAllMine
    {
        public DeleteView()
            : base(33246, "USE_WM_COMMAND_STRCMD")
        { }
    }

    //Command to rename Element - command exists in the native context menu
    public partial class RenameElement : CommandBase
    {
        public RenameElement()
            : base(33247, "USE_WM_COMMAND_STRCMD")
        { }
    }

    //Command to Make Family Element Editable
    public class MakeFamilyElementEditable : RelinquishAllMine
    {
        public MakeFamilyElementEditable()
            : base(1104, "USE_WM_COMMAND_STRCMD")
        { }
    }
    #endregion // create/edit family commands

    #region create new project elements commands
    //Object for state of NEW SHEET command
    public partial class NewSheet : CommandBase
    {
        public NewSheet()
            : base(32958, "ID_VIEW_NEW_SHEET")
        {
        }
    }
    #endregion

    #region settings/export family types commands
    //Command for the dialog to open for managing the decals
    public partial class DecalTypes : CommandBase
    {
        //Should the existing decals be checked
        private bool m_bCheckDecalsExist;

        //Public methods
        public DecalTypes(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            m_bCheckDecalsExist = true;
        }

        public DecalTypes()
            : base(33188, "ID_SETTINGS_DECAL_TYPES")
        {
            m_bCheckDecalsExist = false;
        }
    }

    //Inhehits the DecalTypes command object
    //Command for the dialog to open for managing the decals
    public class PlaceDecal : DecalTypes
    {
        //Public methods
        public PlaceDecal()
            : base(33789, "ID_RM_CREATE_DECAL")
        {
            //Get descendants Ids into the descendants list
            AddCommands(new int[] { 33789 },
                new string[] { "ID_RM_CREATE_DECAL", "ID_RM_CREATE_DECAL_RibbonListButton"}, "ID_RM_CREATE_DECAL");
        }
    }

    //Command for TransferStandardsCmd command dialog
    public partial class TransferStandards : CommandBase
    {
        //Public methods
        public TransferStandards()
            : base(33699, "ID_TRANSFER_PROJECT_STANDARDS")
        {
        }
    }
    #endregion // settings/export family types commands

    #region settings commands

    //Command for the dialog to open for managing the materials
    public partial class MaterialsCmd : CommandBase
    {
        public MaterialsCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
        }

        public MaterialsCmd()
            : base(33184, "ID_SETTINGS_MATERIALS")
        {
        }
    }

    //Command for the dialog to open for fill patterns
    public partial class FillPatternsCmd : CommandBase
    {
        //Public methods

        public FillPatternsCmd()
            : base(33163, "ID_SETTINGS_FILLPATTERNS")
        {
        }
    }

    //Command for the dialog to open for Options
    public partial class RevitOptionsCmd : CommandBase
    {
        //Public methods
        public RevitOptionsCmd()
            : base(33195, "ID_Options")
        {
        }
    }
    #endregion

    #region photorendering commands
    
    //Command to open render dialog
    public partial class RenderCmd : CommandBase
    {
        public RenderCmd()
            : base(1782, "ID_PHOTO_RENDERING_VIEW")
        {
        }
    }
    #endregion

    #region additional commands

    //Command to switch between project browser and system browser
    public partial class ProjectBrowserSwithCmd : CommandBase
    {
        public ProjectBrowserSwithCmd()
            : base(32957, "ID_VIEW_PROJECTEXPLORER")
        {
        }
    }

    //Command to edit group
    public partial class EditGroupCmd : CommandBase
    {
        public EditGroupCmd()
            : base(2130, "Dialog_ElementGroup_EditGroupNew:Control_ElementGroup_EditgroupGroupEdit", "ID_EDITGROUP_GROUP_EDIT")
        {
        }
    }

    #endregion
}
