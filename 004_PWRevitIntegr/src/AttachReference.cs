using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Base class for attach or link CAD file
    /// </summary>
    public class AttachReference : CommandBase, IDisposable
    {
        private unsafe FileRVTRefHookHandler* m_pRvtRefAttachHook;
        protected bool m_bIsLink;
        protected bool m_bIsOverlay;
        protected bool m_bDisableManualPositioning;
        /// <summary>
        /// List containing allowed file extensions to be selected
        /// </summary>
        protected ArrayList ExtensionList;

        // Holds list of extensions to process
        protected virtual ArrayList LinkExtensions
        {
            get { return this.ExtensionList; }
        }

        /// <summary>
        /// Class constructor
        /// </summary>
        /// <param name="WmCommandId">Numeric command ID</param>
        /// <param name="strCommandId">String command ID</param>
        public unsafe AttachReference(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            this.m_pRvtRefAttachHook = null;
            m_bIsLink = true;
            m_bDisableManualPositioning = false;
        }

        // Returns whether command should link file or attach
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool IsLink()
        {
            return this.m_bIsLink;
        }
        // Returns whether command should create link as "Overlay" or as
        // normal external reference
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool IsOverlay()
        {
            return m_bIsOverlay;
        }

        // Returns type of the active link file utilized in the command.
        public virtual DocumentStorage.DocType LinkType
        {
            get { return DocumentStorage.DocType.None; }
        }
        // Method used to separate actual attaching (e.g. manual position)
        // e.g. from linking (IFC which has no manual position)
        // Also used while adding reference to the central file
        public virtual void DisableManualPositioning([MarshalAs(UnmanagedType.U1)] bool bNewValue)
        {
            this.m_bDisableManualPositioning = bNewValue;
        }

        /// <summary>
        /// Dispose in public
        /// </summary>
        new public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Command handler for Reload from or Reference Managenemt dialogs
    /// </summary>
    public class ReloadFrom : CommandBase
    {
        // WM command
        public ReloadFrom() : base(1386, "USE_WM_COMMAND_STRCMD") { }
    }

    /// <summary>
    /// Command handler for Attach AutoCAD command
    /// </summary>
    public partial class AttachCadReference : AttachReference
    {
        private protected unsafe CadReferenceAttachHookHandler* m_pCadRefHook;

        // 32961 Could be WM_ command also (ID_FILE_CADFORMAT_LINK)
        public AttachCadReference(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            try
            {
                ExtensionList = new ArrayList();
                ExtensionList.Add(Constants.DWGExtension.ToLower());
                ExtensionList.Add(Constants.DXFExtension.ToLower());
                ExtensionList.Add(Constants.DGNExtension.ToLower());
                ExtensionList.Add(Constants.SATExtension.ToLower());
                ExtensionList.Add(Constants.SKPExtension.ToLower());
                unsafe
                {
                    CadReferenceAttachHookHandler* pHandler =
                        (CadReferenceAttachHookHandler*)NativeModule.@new(160ul);
                    try
                    {
                        this.m_pCadRefHook = pHandler != null ? NativeModule.ConstructCadReferenceAttachHookHandler(pHandler) : (CadReferenceAttachHookHandler*)null;
                    }
                    catch
                    {
                        NativeModule.delete((void*)pHandler);
                        throw;
                    }
                }
                this.m_bIsOverlay = false;
            }
            catch
            {
                base.Dispose(true);
                throw;
            }
        }
        // WM command
        public AttachCadReference() : base(32961, "ID_FILE_CADFORMAT_LINK")
        {
            try
            {
                ExtensionList = new ArrayList();
                ExtensionList.Add(Constants.DWGExtension.ToLower());
                ExtensionList.Add(Constants.DXFExtension.ToLower());
                ExtensionList.Add(Constants.DGNExtension.ToLower());
                ExtensionList.Add(Constants.SATExtension.ToLower());
                ExtensionList.Add(Constants.SKPExtension.ToLower());
                unsafe
                {
                    CadReferenceAttachHookHandler* pHandler =
                        (CadReferenceAttachHookHandler*)NativeModule.@new(160ul);
                    try
                    {
                        this.m_pCadRefHook = pHandler != null ? NativeModule.ConstructCadReferenceAttachHookHandler(pHandler) : (CadReferenceAttachHookHandler*)null;
                    }
                    catch
                    {
                        NativeModule.delete((void*)pHandler);
                        throw;
                    }
                }
                this.m_bIsOverlay = false;
            }
            catch
            {
                base.Dispose(true);
                throw;
            }
        }

        // Returns type of the active link file utilized in the command.
        public override DocumentStorage.DocType LinkType
        {
            get { return DocumentStorage.DocType.LinkCAD; }
        }
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposing)
        {
            if (bDisposing)
            {
                try
                {
                    DisposeHook();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                try
                {
                    FinalizeHook();
                }
                finally
                {
                    base.Dispose(false);
                }
            }
        }
    }

    /// <summary>
    /// Command handler for Attach DWF command
    /// </summary>
    public partial class AttachDWFReference : AttachReference
    {
        private unsafe FileDialogHookHandler* m_pDWFRefAttachHook;

        // 3401 Could be WM_ command also (ID_MARKUPS_LOAD)
        public AttachDWFReference(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            try
            {
                ExtensionList = new ArrayList();
                ExtensionList.Add(Constants.DWFExtension.ToLower());
                ExtensionList.Add(Constants.DWFXExtension.ToLower());
                unsafe
                {
                    FileDialogHookHandler* pHandler =
                        (FileDialogHookHandler*)NativeModule.@new(144ul);
                    try
                    {
                        this.m_pDWFRefAttachHook = pHandler != null ? NativeModule.ConstructFileDialogHookHandler(pHandler) : (FileDialogHookHandler*)null;
                    }
                    catch
                    {
                        NativeModule.delete((void*)pHandler);
                        throw;
                    }
                }
                this.m_bIsOverlay = false;
            }
            catch
            {
                base.Dispose(true);
                throw;
            }
        }
        // ID_MARKUPS_LOAD
        public AttachDWFReference() : base(3401, "ID_MARKUPS_LOAD")
        {
            try
            {
                ExtensionList = new ArrayList();
                ExtensionList.Add(Constants.DWFExtension.ToLower());
                ExtensionList.Add(Constants.DWFXExtension.ToLower());
                unsafe
                {
                    FileDialogHookHandler* pHandler =
                        (FileDialogHookHandler*)NativeModule.@new(144ul);
                    try
                    {
                        this.m_pDWFRefAttachHook = pHandler != null ? NativeModule.ConstructFileDialogHookHandler(pHandler) : (FileDialogHookHandler*)null;
                    }
                    catch
                    {
                        NativeModule.delete((void*)pHandler);
                        throw;
                    }
                }
                this.m_bIsOverlay = false;
            }
            catch
            {
                base.Dispose(true);
                throw;
            }
        }

        // Returns type of the active link file utilized in the command.
        public override DocumentStorage.DocType LinkType
        {
            get { return DocumentStorage.DocType.LinkDWF; }
        }
        
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposing)
        {
            if (bDisposing)
            {
                try
                {
                    DisposeHook();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                try
                {
                    FinalizeHook();
                }
                finally
                {
                    base.Dispose(false);
                }
            }
        }
    }

    /// <summary>
    /// Command handler for Attach IFC command
    /// </summary>
    public class AttachIFCReference : AttachDWFReference
    {
        // 35853 Could be WM_ command also
        public AttachIFCReference() : base(35853, "ID_IFC_LINK")
        {
            // The IFC files replace the markup extensions of the base command
            ExtensionList = new ArrayList();
            ExtensionList.Add(Constants.IFCExtension.ToLower());
            ExtensionList.Add(Constants.IFCZipExtension.ToLower());
            ExtensionList.Add(Constants.IFCXMLExtension.ToLower());
        }

        // Returns type of the active link file utilized in the command.
        public override DocumentStorage.DocType LinkType
        {
            get { return DocumentStorage.DocType.LinkIFC; }
        }
    }

    /// <summary>
    /// Command handler for Manage links manu item
    /// </summary>
    public class ManageLinks : CommandBase
    {
        // 33279 Could be WM_ command also ID_LINKED_DWG
        public ManageLinks() : base(33279, "ID_LINKED_DWG") { }
    }
}
