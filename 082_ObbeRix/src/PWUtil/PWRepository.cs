using DranoTo;
using System.Collections;
using System;
using System.Collections.Generic;
using System.DirectoryServices.ActiveDirectory;

namespace PWUtil
{
	/// <summary>
	/// An adapter to both ProjectWise V4 and V7.
	/// </summary>
	public partial class PWRepository : DranoTo.Repository
	{
		/// <summary>
		/// The pointer to the datasource.
		/// </summary>
		unsafe private void*				m_hDatasource;

		/// <summary>
		/// hold on to the root instance so that we can get to the repository etc
		/// </summary>
		private DranoTo.KNSystem				m_knSystem;

		/// <summary> 
		/// hold on to the last saved query</summary>
		private System.Collections.SortedList	m_lastSavedQueryId;

		/// <summary>
		/// Node type for referenced item.
		/// </summary>
		protected DranoTo.KNNodeType m_pwRefNodeType;
		
		/// <summary>
		/// Node type for linked item.
		/// </summary>
		protected DranoTo.KNNodeType m_pwLinkSetNodeType;
		
		/// <summary>
		/// Node type for a flat set item.
		/// </summary>
		protected DranoTo.KNNodeType m_pwFlatSetNodeType;
		
		/// <summary>
		/// Node type for a compound document.
		/// </summary>
		protected DranoTo.KNNodeType m_pwKDMNodeType;
		
		/// <summary>
		/// Node type for a model.
		/// </summary>
		protected DranoTo.KNNodeType m_modelNodeType;

		/// <summary>
		/// Node type for a data shortcut.
		/// </summary>
		protected DranoTo.KNNodeType m_DsModelNodeType;
		
		/// <summary>
		/// Link type for references.
		/// </summary>
		protected DranoTo.KNLinkType m_pwRefLinkType;
		
		/// <summary>
		/// Link type for flat sets.
		/// </summary>
		protected DranoTo.KNLinkType m_pwFlatSetLinkType;
		
		/// <summary>
		/// Link type for link sets.
		/// </summary>
		protected DranoTo.KNLinkType m_pwLinkSetLinkType;
		
		/// <summary>
		/// Link type for documents.
		/// </summary>
		protected DranoTo.KNLinkType m_kdmLinkType;
		
		/// <summary>
		/// Link type for models.
		/// </summary>
		protected DranoTo.KNLinkType m_modelLinkType;
		
		/// <summary>
		/// Link type for data shortcuts.
		/// </summary>
		protected DranoTo.KNLinkType m_dataShortcutModelLinkType;


        protected DranoTo.KNLinkType m_associationLinkType;
        /// <summary>
		/// Constructor that sets the datasource pointer to the active datasource.
		/// </summary>
		unsafe public PWRepository(DranoTo.KNSystem knSystem)
		{
			m_hDatasource = PWUtil_Globals.aaApi_GetActiveDatasource();
			m_knSystem = knSystem;
			m_lastSavedQueryId = new System.Collections.SortedList();

            m_pwRefNodeType = new DranoTo.KNNodeType();
            m_pwRefNodeType.DisplayName = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("NodeType_Document");
            m_pwRefNodeType.Shape = KNSHAPE.KNSHAPE_POLYGON;
            m_pwRefNodeType.PictureName = "refset_item";
			m_pwRefNodeType.UseText = true;
			m_pwRefNodeType.ID = "100";

			m_pwLinkSetNodeType = new DranoTo.KNNodeType();
            m_pwLinkSetNodeType.DisplayName = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("NodeType_LinkSet");
            m_pwLinkSetNodeType.Shape = KNSHAPE.KNSHAPE_UP_TRIANGLE;
            m_pwLinkSetNodeType.PictureName = "linkset_item";
			m_pwLinkSetNodeType.UseText = true;
			m_pwLinkSetNodeType.ID = "101";

			m_pwFlatSetNodeType = new DranoTo.KNNodeType();
            m_pwFlatSetNodeType.DisplayName = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("NodeType_DocumentSet");
            m_pwFlatSetNodeType.Shape = KNSHAPE.KNSHAPE_PARALLELOGRAM;
            m_pwFlatSetNodeType.PictureName = "set_item";
			m_pwFlatSetNodeType.UseText = true;
			m_pwFlatSetNodeType.ID = "102";

			m_pwKDMNodeType = new DranoTo.KNNodeType();
            m_pwKDMNodeType.DisplayName = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("NodeType_DependencyMap");
            m_pwKDMNodeType.Shape = KNSHAPE.KNSHAPE_UP_TRIANGLE;
            m_pwKDMNodeType.PictureName = "designMap";
			m_pwKDMNodeType.UseText = true;
			m_pwKDMNodeType.ID = "103";
			
			m_modelNodeType = new DranoTo.KNNodeType();
            m_modelNodeType.DisplayName = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("NodeType_Model");
            m_modelNodeType.Shape = KNSHAPE.KNSHAPE_POLYGON;
            m_modelNodeType.PictureName = "model_item";
			m_modelNodeType.UseText = true;
			m_modelNodeType.ID = "104";
			
			m_DsModelNodeType = new DranoTo.KNNodeType();
            m_DsModelNodeType.DisplayName = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("Datashortcut");
            m_DsModelNodeType.Shape = KNSHAPE.KNSHAPE_UP_TRIANGLE;
			m_DsModelNodeType.UseText = true;
			m_DsModelNodeType.ID = "105";
			
			m_pwRefLinkType = new DranoTo.KNLinkType();
			m_pwRefLinkType.TransferParameter = false;
			m_pwRefLinkType.AffectAsDirection = true;
			m_pwRefLinkType.CriticalPath = true;
			m_pwRefLinkType.ID = "100";
			m_pwRefLinkType.IsForViewerOnly = true;
            m_pwRefLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("ReferenceRel");
            
			m_pwFlatSetLinkType = new DranoTo.KNLinkType();
			m_pwFlatSetLinkType.TransferParameter = false;
			m_pwFlatSetLinkType.AffectAsDirection = true;
			m_pwFlatSetLinkType.CriticalPath = true;
			m_pwFlatSetLinkType.ID = "101";
			m_pwFlatSetLinkType.IsForViewerOnly = true;
            m_pwFlatSetLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("FlatSetRel");
            
			m_pwLinkSetLinkType = new DranoTo.KNLinkType();
			m_pwLinkSetLinkType.TransferParameter = false;
			m_pwLinkSetLinkType.AffectAsDirection = true;
			m_pwLinkSetLinkType.CriticalPath = true;
			m_pwLinkSetLinkType.ID = "102";
			m_pwLinkSetLinkType.IsForViewerOnly = true;
            m_pwLinkSetLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("LinkSetRel");
            
			m_kdmLinkType = new DranoTo.KNLinkType();
			m_kdmLinkType.TransferParameter = false;
			m_kdmLinkType.AffectAsDirection = true;
			m_kdmLinkType.CriticalPath = true;
			m_kdmLinkType.ID = "103";
			m_kdmLinkType.IsForViewerOnly = true;
            m_kdmLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("KDMRel");
            
			m_modelLinkType = new DranoTo.KNLinkType();
			m_modelLinkType.TransferParameter = false;
			m_modelLinkType.AffectAsDirection = true;
			m_modelLinkType.CriticalPath = true;
			m_modelLinkType.ID = "104";
			m_modelLinkType.IsForViewerOnly = true;
            m_modelLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("ModelRel");
            
			m_dataShortcutModelLinkType = new DranoTo.KNLinkType();
			m_dataShortcutModelLinkType.TransferParameter = false;
			m_dataShortcutModelLinkType.AffectAsDirection = true;
			m_dataShortcutModelLinkType.CriticalPath = true;
			m_dataShortcutModelLinkType.ID = "105";
			m_dataShortcutModelLinkType.IsForViewerOnly = true;
            m_dataShortcutModelLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("Datashortcut");
			
			m_associationLinkType = new DranoTo.KNLinkType();
			m_associationLinkType.TransferParameter = false;
			m_associationLinkType.AffectAsDirection = true;
			m_associationLinkType.CriticalPath = true;
			m_associationLinkType.ID = "106";
			m_associationLinkType.IsForViewerOnly = true;
            m_associationLinkType.Name = ObbeRix.DMPWClient.LocalizedResourceManager().GetLocalizedString("Association");
        }

		/// <summary>
		/// Accessor for our datasource pointer.
		/// </summary>
		unsafe public void* Datasource()
		{
			return m_hDatasource;
		}

		/// <summary>
		/// Creates project based on the absolute folder path.  
		/// </summary>
		[System.Security.SecurityCritical]
		public int CreateProject(DranoTo.KNProject in_project)
		{
            return 0;
        }

		/// <summary>
		/// The first method to find local file. 
		/// It is called only when
		/// 
		/// 1 User create session
		/// 2 User adds doc to folder / doc set
		/// 3 user refresh a folder window
		/// </summary>
		[System.Security.SecurityCritical]
		public DranoTo.KNDocument FindLocalDocument(string in_path, string in_name)
		{
            return FindLocalDocument2(in_path, in_name, true);
        }
		
		/// <summary>
		/// Retrieves all out of date documents under the specified folder from the repository.  
		/// </summary>
		[System.Security.SecurityCritical]
		public int GetAllOutOfDateDocument(DranoTo.KNProject in_project, System.Collections.ArrayList out_docs)
		{
            return 0;
        }
		
		/// <summary>
		/// Retrieves the history of a specific document from the repository. 
		/// </summary>
		[System.Security.SecurityCritical]
		public int GetHistory(DranoTo.KNDocument in_doc, System.Collections.ArrayList out_history)
		{
            return 0;
        }

        /// <summary>
		/// Retrieves the error generated by the most recent *failed* ProjectWise operation.
		/// </summary>
		[System.Security.SecurityCritical]
		unsafe public string GetLastError()
		{
            string msg = new string(PWUtil_Globals.aaApi_GetLastErrorMessage());

            msg += "\r\n";
            msg += new string(PWUtil_Globals.aaApi_GetLastErrorDetail());

            return msg;
        }

		/// <summary>
		/// Retrieves a specified project with information inlcuding projectname, projectnumber and description etc from 
		/// the repository. 
		/// </summary>
		[System.Security.SecurityCritical]
		public int GetProject(DranoTo.KNProject in_project)
		{
            return 0;
        }

		/// <summary>
		/// Returns the local path of the project, which is its repository reference.
		/// </summary>
		[System.Security.SecurityCritical]
		public string GetProjectLocalPath(DranoTo.KNProject in_project)
        {
            return in_project.RepositoryReference;
        }
        
		/// <summary>
		/// Intended for setting connection parameters.
		/// </summary>
		[System.Security.SecurityCritical]
		public void Initialize(ArrayList in_nameValuePairs)
		{
        }

		/// <summary>
		/// Determine if a given document is on the repository
		/// </summary>
		[System.Security.SecurityCritical]
		public bool IsDocumentInServer(DranoTo.KNDocument in_doc)
		{
			int pwDocGuidLength = in_doc.ID.Length;

			// without GUID, no matter what the type,
			// we can definitely know it is not a valid PW Doc.
			bool match = (0 != pwDocGuidLength);

			return match;
		}

		/// <summary>
		/// Logs a specific user in to the repository.
		/// </summary>
		[System.Security.SecurityCritical]
		public int Login(DranoTo.KNUser in_user, string in_password)
		{
			return 0;
		}
    
		/// <summary>
		/// This function logouts current user.
		/// </summary>
		[System.Security.SecurityCritical]
		public int Logout()
        {
            return 0;
        }

		/// <summary>
		/// Remove specific project from local dabasase.  
		/// </summary>
		[System.Security.SecurityCritical]
		public int RemoveProject(DranoTo.KNProject in_project)
        {
            return 0;
        }

		/// <summary>
		/// Renames a document.
		/// </summary>
		[System.Security.SecurityCritical]
		public int RenameDocument(DranoTo.KNDocument in_doc, string in_newName)
		{
            return 0;
		}

		/// <summary>
		/// get the last error of import and export 
		/// </summary>
		[System.Security.SecurityCritical]
		public string GetLastImpExpError()
		{
			return m_lastImpExpErrorMsg;
		}

		/// <summary>
		/// This function is called after repository is connected to DataShortcutProject in order
		/// to register repository specific node and Link types  
		/// </summary>
		[System.Security.SecurityCritical]
		public void RegisterRepositorySpecTypes()
		{
            if (null != m_pwRefNodeType)
			{
				m_knSystem.GetNodeTypes().Add(m_pwRefNodeType, true);
			}

			if (null != m_pwLinkSetNodeType)
			{
				m_knSystem.GetNodeTypes().Add(m_pwLinkSetNodeType, true);
			}

			if (null != m_pwFlatSetNodeType)
			{
				m_knSystem.GetNodeTypes().Add(m_pwFlatSetNodeType, true);
			}

			if (null != m_pwKDMNodeType)
			{
				m_knSystem.GetNodeTypes().Add(m_pwKDMNodeType, true);
			}

			if (null != m_modelNodeType)
			{
				m_knSystem.GetNodeTypes().Add(m_modelNodeType, true);
			}

			if (null != m_pwRefLinkType)
			{
				m_knSystem.GetLinkTypes().Add(m_pwRefLinkType, true);
			}

			if (null != m_pwFlatSetLinkType)
			{
				m_knSystem.GetLinkTypes().Add(m_pwFlatSetLinkType, true);
			}

			if (null != m_pwLinkSetLinkType)
			{
				m_knSystem.GetLinkTypes().Add(m_pwLinkSetLinkType, true);
			}

			if (null != m_kdmLinkType)
			{
				m_knSystem.GetLinkTypes().Add(m_kdmLinkType, true);
			}

			if (null != m_modelLinkType)
			{
				m_knSystem.GetLinkTypes().Add(m_modelLinkType, true);
			}
		}

		/// <summary>
		/// Creates a KNProject object from a native ProjectWise CVaultBuffer.
		/// </summary>
		unsafe private static DranoTo.KNProject CreateKNProjectFromPWBuffer(aac.CVaultBuffer* pProject)
		{
            return CreateKNProjectFromPWBuffer(pProject, 0);
        }

		/// <summary>
		/// Creates a KNUser object from a native ProjectWise CUserBuffer.
		/// </summary>
		unsafe private DranoTo.KNUser CreateKNUser(CUserBuffer* pUser)
		{
			if (0 != (int)pUser && 0 != pUser->m_dataBufferP)
			{
                DranoTo.KNUser user = new DranoTo.KNUser();
                
                string userName = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(pUser->m_dataBufferP,
													(int)DMS_BUFF_TAG_ENUM.DMS_TAG_USERNAME, 0));
				user.Name = userName;
				
				int userId = PWUtil_Globals.aaApi_DmsDataBufferGetNumericProperty(pUser->m_dataBufferP,
													(int)DMS_BUFF_TAG_ENUM.DMS_TAG_USERID, 0);
				user.ID = Convert.ToString(userId);
				
				string email;
				if (PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(pUser->m_dataBufferP,
													(int)DMS_BUFF_TAG_ENUM.DMS_TAG_EMAIL, 0) != null)
				{
					email = new string(PWUtil_Globals.aaApi_DmsDataBufferGetStringProperty(pUser->m_dataBufferP,
													(int)DMS_BUFF_TAG_ENUM.DMS_TAG_EMAIL, 0));
				}
				else
				{
					email = "";
				}
				user.Email = email;
				
				return user;
			}
			
			return null;
		}
		
		/// <summary>
		/// Finds a project by its GUID.
		/// </summary>
		private DranoTo.KNProject GetProjByGUID(string in_projGuid)
		{
			return m_knSystem.GetProjects().GetProject(in_projGuid.ToUpper());
        }
				
		/// <summary>
		/// Accessor for the ProjectWise reference node type.
		/// </summary>
		public DranoTo.KNNodeType GetRefNodeType()
		{
			return m_pwRefNodeType;
		}
		
		/// <summary>
		/// Accessor for the ProjectWise link set node type.
		/// </summary>
		public DranoTo.KNNodeType GetLinkSetNodeType()
		{
			return m_pwLinkSetNodeType;
		}

		/// <summary>
		/// Accessor for the ProjectWise flat set node type.
		/// </summary>
		public DranoTo.KNNodeType GetFlatSetNodeType()
		{
			return m_pwFlatSetNodeType;
		}
		
		/// <summary>
		/// Accessor for the ProjectWise wrapped doc node type.
		/// </summary>
		public DranoTo.KNNodeType GetDMXNodeType()
		{
			return m_pwKDMNodeType;
		}

		/// <summary>
		/// Accessor for the model node type.
		/// </summary>
		public DranoTo.KNNodeType GetModelNodeType()
		{
			return m_modelNodeType;
		}

		public DranoTo.KNNodeType GetDataShortcutModelNodeType()
		{
			return m_DsModelNodeType;
		}

		/// <summary>
		/// Accessor for the ProjectWise reference link type.
		/// </summary>
		public DranoTo.KNLinkType GetRefLinkType()
		{
			return m_pwRefLinkType;
		}

		/// <summary>
		/// Accessor for the ProjectWise flat set link type.
		/// </summary>
		public DranoTo.KNLinkType GetFlatSetLinkType()
		{
			return m_pwFlatSetLinkType;
		}

		/// <summary>
		/// Accessor for the ProjectWise link set link type.
		/// </summary>
		public DranoTo.KNLinkType GetLinkSetLinkType()
		{
			return m_pwLinkSetLinkType;
		}

		/// <summary>
		/// Accessor for the ProjectWise wrapped doc link type.
		/// </summary>
		public DranoTo.KNLinkType GetDMXLinkType()
		{
			return m_kdmLinkType;
		}

		/// <summary>
		/// Accessor for the PW model style link type.
		/// </summary>
		public DranoTo.KNLinkType GetModelLinkType()
		{
			return m_modelLinkType;
		}

		/// <summary>
		/// Accessor for the data shortcut link type.
		/// </summary>
		public DranoTo.KNLinkType GetDataShortcutModelLinkType()
		{
			return m_dataShortcutModelLinkType;
		}

		public DranoTo.KNLinkType GetAssociationLinkType()
		{
			return m_associationLinkType;
		}

		/// <summary>
		/// The Project ID of the exported root project. 
		/// </summary>
		public static int m_rootExportProjectId = 0;
		
		/// <summary> 
		/// when it is true, project's child won't be processed for cut or delete or promote because the 
		/// parent of the project has been deleted already</summary>
		public static bool m_skipProjecEnding = false;	
		
		/// <summary> 
		/// when it is true, we won't check whether the doc delete is selected or the
		/// referencees will also be deleted at all.</summary>
		public static bool m_skipDocumentEnding = false;	

		/// <summary>
		/// the last error message from the import and export in Pw Repository..
		/// </summary>
		public static string m_lastImpExpErrorMsg = null;
	}
}
