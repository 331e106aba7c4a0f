#region Namespaces
using System;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
#endregion

namespace PWRevitIntegr
{
    #region SimpleRevitCmd
    /// <summary>
    /// SimpleRevitCmd class.
    /// Base class for all Revit internal commands executed by Plugin.
    /// </summary>
    public class SimpleRevitCmd : CommandBase
    {
        public SimpleRevitCmd( int WmCommandId, string strCommandId )
            : base (WmCommandId, strCommandId)
        {
            m_DocType = DocumentStorage.DocType.Unknown;
        }
        protected DocumentStorage.DocType m_DocType;
    }
    #endregion
    #region NewProject
    /// <summary>
    /// Handles new project creation on "New Project" command execution.
    /// </summary>
    public class NewProject : CommandBase
    {
        public NewProject() : base(33179, "ID_FILE_NEW_CHOOSE_TEMPLATE")
        {
        }
    }
    #endregion
    #region OpenRevitFileCmd
    /// <summary>
    /// Handles file opening on "Open" command execution.
    /// </summary>
    public partial class OpenRevitFileCmd : CommandBase
    {
        public OpenRevitFileCmd(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
        }
        public OpenRevitFileCmd() : base(57601, "ID_REVIT_FILE_OPEN")
        {
        }
  
        public override Autodesk.Revit.UI.Result Execute()
        {
            DocumentStorage.OpenResults openResult;

            // Until opened, wait.
            while ((openResult = OpenDocumentFromPW(null)) == DocumentStorage.OpenResults.Blocked)
            {

            }

            return Result.Succeeded;

        }

        public static string FilePathToOpen
        {
            get { return m_sFilePathToOpen; }
        }
        protected static string m_sFilePathToOpen = "";
        protected virtual DocumentStorage.OpenDlgType GetOpenDlgType()
        {
            return DocumentStorage.OpenDlgType.DlgRevitAll;
        }
    }
   
    #endregion
    #region OpenProjectFileCmd

    public class OpenProjectFileCmd : OpenRevitFileCmd
    {
        public OpenProjectFileCmd() : base(59800, "ID_APPMENU_PROJECT_OPEN")
        {
        }
        protected override DocumentStorage.OpenDlgType GetOpenDlgType()
        {
            return DocumentStorage.OpenDlgType.DlgProjectFile;
        }
    }

    #endregion
    #region OpenFamilyFileCmd

    public class OpenFamilyFileCmd : OpenRevitFileCmd
    {
        public OpenFamilyFileCmd() : base(35365, "ID_FAMILY_OPEN")
        {
        }
        protected override DocumentStorage.OpenDlgType GetOpenDlgType()
        {
            return DocumentStorage.OpenDlgType.DlgFamilyFile;
        }
    }
    #endregion
    #region SaveCmd
    /// <summary>
    /// Handles file save execution. 
    /// </summary>
    public class SaveCmd : CommandBase
    {
        public SaveCmd() : base( 57603, "ID_REVIT_FILE_SAVE" )
        {
        }
    }
    #endregion
       
    #region LoadFamilyCmd
    /// <summary>
    /// Handles family loading.
    /// Creates the hook for the select family dialog.
    /// </summary>

    public partial class LoadFamilyCmd : CommandBase, IDisposable
    {
        public LoadFamilyCmd() : base(32984, "ID_FAMILY_LOAD")
        {
            unsafe
            {
                SelectFamilyDlgHookHandler* pHook = (SelectFamilyDlgHookHandler*)System.Runtime.InteropServices.Marshal.AllocHGlobal(sizeof(SelectFamilyDlgHookHandler));
                *pHook = new SelectFamilyDlgHookHandler();
                m_pSelectFamilyDlgHook = pHook;
            }
        }
   
        public void Dispose()
        {
            Dispose(true);

            // Take yourself off the Finalization queue 
            // to prevent finalization code for this object

            GC.SuppressFinalize(this);
        }

        unsafe SelectFamilyDlgHookHandler*  m_pSelectFamilyDlgHook;
    }
    #endregion
    #region SaveToFamilyCmd

    public class SaveToFamilyCmd : CommandBase
    {
        public SaveToFamilyCmd( int WmCommandId, string strCommandId ) : base( WmCommandId, strCommandId )
        {
        }
        public SaveToFamilyCmd() : base(33912, "USE_WM_COMMAND_STRCMD")
        {
        }
    }
    #endregion
    #region ReloadFamilyCmd
    /// <summary>
    /// Handles family reload in project.
    /// Has no associated ribbon button.
    /// </summary>

    public class ReloadFamilyCmd : CommandBase
    {
        //There is no associated ribbon button for Revit Reload command
        public ReloadFamilyCmd() : base(782, "USE_WM_COMMAND_STRCMD")
        {
        }
    }
    #endregion
    #region LoadFamilyGRPCmd
    /// <summary>
    /// Handles family group loading.
    /// </summary>

    public class LoadFamilyGRPCmd : CommandBase
    {
        public LoadFamilyGRPCmd( int WmCommandId, string strCommandId ) : base( WmCommandId, strCommandId )
        {
        }
        public LoadFamilyGRPCmd() : base(33695, "ID_LOAD_GROUP")
        {
        }
    }
    #endregion
    #region SaveToFamilyGRPCmd
    /// <summary>
    /// Handles Save As Group.
    /// </summary>

    public class SaveToFamilyGRPCmd : CommandBase
    {
        public SaveToFamilyGRPCmd( int WmCommandId, string strCommandId ) : base( WmCommandId, strCommandId )
        {
        }
        public SaveToFamilyGRPCmd() : base(33696, "USE_WM_COMMAND_STRCMD")
        {
            m_bSaveGroup = true;
        }
        protected bool m_bSaveGroup;
    }
    #endregion
    
}
