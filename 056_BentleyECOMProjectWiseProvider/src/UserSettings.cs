using System;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace Bentley.ECOM.ProjectWiseProvider
{
	/// <summary>
	/// This class reads from the DMSUserSettings ECClass to determine the various user-related configuration parameters
	/// </summary>
	public class UserSettings
	{
		private const string KEY = "UserSettings";

		private DatasourceSettings m_datasourceSettings;
		private bool m_initialized = false;
		private string m_workingDirectory;
		private string m_webClientWorkingDirectory;
		private bool m_showDialogOnError;
		private bool m_showSelectiveSetOpen;
		private bool m_showOrganizerOnLogout;
		private bool m_showDisplayDescription;
		private bool m_selectLastUsedFolder;
		private bool m_showFileProperties;
		private bool m_showDocumentThumbnail;
		private bool m_showFullTextSearch;
		private bool m_saveChangesWithoutConfirmation;
		private bool m_selectLastUsedAttributePage;
		private bool m_initiallyOpenAttributesPage;
		private bool m_showSubFolders;
		private bool m_hideFolderHierarchy;
		private bool m_canModifyFolder;
		private bool m_canCreateFolder;
		private bool m_canDeleteFolder;
		private bool m_canModifyDocument;
		private bool m_canCreateDocument;
		private bool m_canDeleteDocument;
		private bool m_canCreateVersion;
		private bool m_showAllVersions;
		private bool m_showCustomFolders;
		private bool m_seeGlobalCustomFolders;
		private bool m_showAuditTrailInDocumentProps;
		private bool m_showAuditTrailInFolderProps;
		private bool m_changeProjectProperties;
		private bool m_changeProjectWorkflow;
		private bool m_changeDocumentState;
		private bool m_requireComments;
		private bool m_allowCheckinComments;
		private bool m_allowNewVersionComments;
		private bool m_allowStateChangeComments;
		private bool m_allowFinalStatusComments;
		private bool m_allowExportComments;
		private bool m_canSetFinalStatus;
		private bool m_canRemoveFinalStatus;
		private bool m_canLeaveLocalCopyOnFree;
		private bool m_canLeaveLocalCopyOnCheckIn;
		private bool m_useUpToDateCopyOnCheckOut;
		private bool m_useUpToDateCopyOnCopyOut;
		private bool m_isAdmin;
		private int m_activeInterface;
		private int m_activeView;
		private string m_userId;

		private RepositoryConnection m_connection;

		private UserSettings(RepositoryConnection connection)
		{
			m_connection = connection;
		}

		/// <summary>
		/// Factory method to create an <see cref="UserSettings"/> instance if it doesn't already exist on the connection
		/// </summary>
		public static UserSettings GetInstance(RepositoryConnection connection)
		{
			if (null == connection)
				return null;

			if (false == connection.ExtendedData.ContainsKey(KEY))
			{
				lock (connection.ExtendedData)
				{
					if (false == connection.ExtendedData.ContainsKey(KEY))
					{
						connection.ExtendedDataValueSetter.Add(KEY, new UserSettings(connection));
					}
				}
			}

			UserSettings settings = GetInstanceNoCreate(connection);
			if (!settings.m_initialized)
			{
				lock (settings)
				{
					if ((!settings.m_initialized) && (false == settings.Initialize(connection)))
					{
						return null;
					}
				}
			}

			return settings;
		}

		/// <summary>
		/// Factory method to retrieve an <see cref="UserSettings"/> instance if it already exists on the connection
		/// </summary>
		internal static UserSettings GetInstanceNoCreate(RepositoryConnection connection)
		{
			if (null == connection)
				throw new ArgumentNullException("connection");

			if (false == connection.ExtendedData.ContainsKey(KEY))
				return null;

			return connection.ExtendedData[KEY] as UserSettings;
		}

		public static void Invalidate(RepositoryConnection connection)
		{
			if (null == connection || false == connection.ExtendedData.ContainsKey(KEY))
				return;
			lock (connection.ExtendedData)
			{
				if (connection.ExtendedData.ContainsKey(KEY))
					connection.ExtendedData.Remove(KEY);
			}
		}

		/// <summary>
		/// Retrieves the UserSettings from the datasource and populates this object
		/// </summary>
		private bool Initialize(RepositoryConnection connection)
		{
			QueryResults results = null;
			PersistenceService persistenceService = PersistenceServiceFactory.GetService();
			var dmsSchema = persistenceService.LocateSchema(connection, "Bentley_DMS", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestReadCompatible);
			bool found = false;
			var query = QueryHelper.CreateQuery(dmsSchema, "DMSUserSettings");
			query.SelectClause.SelectAllProperties = true;
			using (results = persistenceService.ExecuteQuery(connection, query))
			{
				if (null != results)
				{
					foreach (IECInstance userSettingsInst in results.ElementsInAllPages)
					{
						m_workingDirectory = ((false == userSettingsInst["WorkingDirectory"].IsNull) ? userSettingsInst["WorkingDirectory"].StringValue : null);
						m_webClientWorkingDirectory = ((false == userSettingsInst["WebClientWorkingDirectory"].IsNull) ? userSettingsInst["WebClientWorkingDirectory"].StringValue : null);
						m_showDialogOnError = ((userSettingsInst["ShowDialogOnError"].IntValue == 1) ? true : false);
						m_showSelectiveSetOpen = ((userSettingsInst["ShowSelectiveSetOpen"].IntValue == 1) ? true : false);
						m_showOrganizerOnLogout = ((userSettingsInst["ShowOrganizerOnLogout"].IntValue == 1) ? true : false);
						m_showDisplayDescription = ((userSettingsInst["ShowDisplayDescription"].IntValue == 1) ? true : false);
						m_selectLastUsedFolder = ((userSettingsInst["SelectLastUsedFolder"].IntValue == 1) ? true : false);
						m_showFileProperties = ((userSettingsInst["ShowFileProperties"].IntValue == 1) ? true : false);
						m_showDocumentThumbnail = ((userSettingsInst["ShowDocumentThumbnail"].IntValue == 1) ? true : false);
						m_showFullTextSearch = ((userSettingsInst["ShowFullTextSearch"].IntValue == 1) ? true : false);
						m_saveChangesWithoutConfirmation = ((userSettingsInst["SaveChangesWithoutConfirmation"].IntValue == 1) ? true : false);
						m_selectLastUsedAttributePage = ((userSettingsInst["SelectLastUsedAttributePage"].IntValue == 1) ? true : false);
						m_initiallyOpenAttributesPage = ((userSettingsInst["InitiallyOpenAttributesPage"].IntValue == 1) ? true : false);
						m_showSubFolders = ((userSettingsInst["ShowSubFolders"].IntValue == 1) ? true : false);
						m_hideFolderHierarchy = ((userSettingsInst["HideFolderHierarchy"].IntValue == 1) ? true : false);
						m_canModifyFolder = ((userSettingsInst["CanModifyFolder"].IntValue == 1) ? true : false);
						m_canCreateFolder = ((userSettingsInst["CanCreateFolder"].IntValue == 1) ? true : false);
						m_canDeleteFolder = ((userSettingsInst["CanDeleteFolder"].IntValue == 1) ? true : false);
						m_canModifyDocument = ((userSettingsInst["CanModifyDocument"].IntValue == 1) ? true : false);
						m_canCreateDocument = ((userSettingsInst["CanCreateDocument"].IntValue == 1) ? true : false);
						m_canDeleteDocument = ((userSettingsInst["CanDeleteDocument"].IntValue == 1) ? true : false);
						m_canCreateVersion = ((userSettingsInst["CanCreateVersion"].IntValue == 1) ? true : false);
						m_showAllVersions = ((userSettingsInst["ShowAllVersions"].IntValue == 1) ? true : false);
						m_showCustomFolders = ((userSettingsInst["ShowCustomFolders"].IntValue == 1) ? true : false);
						m_seeGlobalCustomFolders = ((userSettingsInst["SeeGlobalCustomFolders"].IntValue == 1) ? true : false);
						m_showAuditTrailInDocumentProps = ((userSettingsInst["ShowAuditTrailInDocumentProps"].IntValue == 1) ? true : false);
						m_showAuditTrailInFolderProps = ((userSettingsInst["ShowAuditTrailInFolderProps"].IntValue == 1) ? true : false);
						m_changeProjectProperties = ((userSettingsInst["CanChangeProjectProperties"].IntValue == 1) ? true : false);
						m_changeProjectWorkflow = ((userSettingsInst["CanChangeProjectWorkflow"].IntValue == 1) ? true : false);
						m_changeDocumentState = ((userSettingsInst["CanChangeDocumentState"].IntValue == 1) ? true : false);
						m_canSetFinalStatus = ((userSettingsInst["CanSetFinalStatus"].IntValue == 1) ? true : false);
						m_canRemoveFinalStatus = ((userSettingsInst["CanRemoveFinalStatus"].IntValue == 1) ? true : false);
						m_canLeaveLocalCopyOnFree = ((userSettingsInst["LeaveLocalCopyOnFree"].IntValue == 1) ? true : false);
						m_canLeaveLocalCopyOnCheckIn = ((userSettingsInst["LeaveLocalCopyOnCheckIn"].IntValue == 1) ? true : false);
						m_useUpToDateCopyOnCheckOut = ((userSettingsInst["UseUpToDateCopyOnCheckOut"].IntValue == 1) ? true : false);
						m_useUpToDateCopyOnCopyOut = ((userSettingsInst["UseUpToDateCopyOnCopyOut"].IntValue == 1) ? true : false);
						m_requireComments = ((1 == userSettingsInst["RequireComments"].IntValue) ? true : false);
						m_allowCheckinComments = ((1 == userSettingsInst["AllowCheckinComments"].IntValue) ? true : false);
						m_allowNewVersionComments = ((1 == userSettingsInst["AllowNewVersionComments"].IntValue) ? true : false);
						m_allowStateChangeComments = ((1 == userSettingsInst["AllowStateChangeComments"].IntValue) ? true : false);
						m_allowFinalStatusComments = ((1 == userSettingsInst["AllowFinalStatusComments"].IntValue) ? true : false);
						m_allowExportComments = ((1 == userSettingsInst["AllowExportComments"].IntValue) ? true : false);
						m_isAdmin = ((userSettingsInst["IsAdmin"].IntValue == 1) ? true : false);
						m_userId = ((false == userSettingsInst["UserId"].IsNull) ? userSettingsInst["UserId"].StringValue : null);
						m_activeInterface = userSettingsInst["ActiveInterface"].IntValue;
						m_activeView = userSettingsInst["ActiveView"].IntValue;
						found = true;
					}
				}
			}

			m_datasourceSettings = DatasourceSettings.GetInstance(connection);

			m_initialized = true;
			return found;
		}

		/// <summary>
		/// Sets the UserSettings instance in the datasource
		/// </summary>
		private bool SetValue(string userSetting, string value)
		{
			PersistenceService persistenceService = PersistenceServiceFactory.GetService();
			var dmsSchema = persistenceService.LocateSchema(m_connection, "Bentley_DMS", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestReadCompatible);
			var userSettingsClass = dmsSchema["DMSUserSettings"];
			IECInstance userSettingsInst = userSettingsClass.CreateInstance();
			userSettingsInst[userSetting].StringValue = value;

			BatchExecutionController<IECInstance> exceptioNController = new BatchExecutionController<IECInstance>(false);
			exceptioNController.ExecutionResultAvailable += delegate(object s, ExecutionResultAvailableEventArgs<IECInstance> e)
			{
				throw (e.Result.Error.InnerException);
			};

			IPageableContainerDataSupplier<IECInstance> supplier = new ForwardCursorDataSupplier<IECInstance>(new IECInstance[] { userSettingsInst });
			using (PageableContainer<IECInstance> results = new PageableContainer<IECInstance>(m_connection.Session, 1, supplier.DefaultPageSize, supplier))
			{
				persistenceService.ExecuteOperations(m_connection, results, null, new ECOperation[] { new UpdateOperation() }, LoadModifiers.None, WriteModifiers.None, exceptioNController, null);
			}
            return true;
		}

		#region Public Members

		/// <summary>
		/// Directory where files downloaded from Document Management should be stored by default
		/// </summary>
		public string WorkingDirectory
		{
			get { return m_workingDirectory; }
		}

		/// <summary>
		/// Directory where files downloaded from Document Management Webclient should be stored by default
		/// </summary>
        public string WebClientWorkingDirectory
		{
            get { return m_webClientWorkingDirectory; }
		}

		/// <summary>
		/// Whether or not to show error dialogs when an exception is thrown
		/// </summary>
		public bool ShowDialogOnError
		{
			get { return m_showDialogOnError; }
		}

		/// <summary>
		/// Whether or not to select the fileset for a selected document
		/// </summary>
		public bool ShowSelectiveSetOpen
		{
			get { return m_showSelectiveSetOpen; }
		}

		/// <summary>
		/// Whether or not to invoke the document manager on program exit
		/// </summary>
		public bool ShowOrganizerOnLogout
		{
			get { return m_showOrganizerOnLogout; }
		}

		/// <summary>
		/// Whether or not to show description instead of filename in the document manager
		/// </summary>
		public bool ShowDisplayDescription
		{
			get { return m_showDisplayDescription; }
		}

		/// <summary>
		/// Whether or not to load the last used folder in the document manager when it starts
		/// </summary>
		public bool SelectLastUsedFolder
		{
			get { return m_selectLastUsedFolder; }
		}

		/// <summary>
		/// Whether or not the file properties of the document should be shown
		/// </summary>
		public bool ShowFileProperties
		{
			get { return m_showFileProperties; }
		}

		/// <summary>
		/// Whether or not the document thumbnail should be shown
		/// </summary>
		public bool ShowDocumentThumbnail
		{
			get { return m_showDocumentThumbnail; }
		}

		/// <summary>
		/// Whether or not the Full Text search option is available
		/// </summary>
		public bool ShowFullTextSearch
		{
			get { return m_showFullTextSearch; }
		}

		/// <summary>
		/// For Edit Attributes and Version Attributes, whether or not the changes should be saved without confirmation
		/// </summary>
		public bool SaveChangesWithoutConfirmation
		{
			get { return m_saveChangesWithoutConfirmation; }
		}

		/// <summary>
		/// Whether the document properties should be opened to the last used tab
		/// </summary>
		public bool SelectLastUsedAttributePage
		{
			get { return m_selectLastUsedAttributePage; }
		}

		/// <summary>
		/// Whether the document properties should be opened to the attributes tab
		/// </summary>
		public bool InitiallyOpenAttributesPage
		{
			get { return m_initiallyOpenAttributesPage; }
		}

		/// <summary>
		/// Whether or not subfolders should be shown in the Folder Browser dialog
		/// </summary>
		public bool ShowSubFolders
		{
			get { return m_showSubFolders; }
		}

		/// <summary>
		/// Whether or not folder hierarchy should be hidden in the Folder Browser dialog
		/// </summary>
		public bool HideFolderHierarchy
		{
			get { return m_hideFolderHierarchy; }
		}

		/// <summary>
		/// Whether or not the user can modify folder attributes
		/// </summary>
		public bool CanModifyFolder
		{
			get { return m_canModifyFolder; }
		}

		/// <summary>
		/// Whether or not the user can create a folder attributes
		/// </summary>
		public bool CanCreateFolder
		{
			get { return m_canCreateFolder; }
		}

		/// <summary>
		/// Whether or not the user can delete folder attributes
		/// </summary>
		public bool CanDeleteFolder
		{
			get { return m_canDeleteFolder; }
		}

		/// <summary>
		/// Whether or not the user can modify document attributes
		/// </summary>
		public bool CanModifyDocument
		{
			get { return m_canModifyDocument; }
		}

		/// <summary>
		/// Whether or not the user can create document attributes
		/// </summary>
		public bool CanCreateDocument
		{
			get { return m_canCreateDocument; }
		}

		/// <summary>
		/// Whether or not the user can delete document attributes
		/// </summary>
		public bool CanDeleteDocument
		{
			get { return m_canDeleteDocument; }
		}

		/// <summary>
		/// Whether or not the user can create new versions
		/// </summary>
		public bool CanCreateVersion
		{
			get { return m_canCreateVersion; }
		}

		/// <summary>
		/// Whether or not the user can show all versions of documents
		/// </summary>
		public bool ShowAllVersions
		{
			get { return m_showAllVersions; }
		}

		/// <summary>
		/// Whether or not the user can view the custom folders
		/// </summary>
		public bool ShowCustomFolders
		{
			get { return m_showCustomFolders; }
		}

		/// <summary>
		/// Whether or not the user can view the global custom folders
		/// </summary>
		public bool SeeGlobalCustomFolders
		{
			get { return m_seeGlobalCustomFolders; }
		}

		/// <summary>
		/// Whether or not the user can show the auditing information in the document properties form
		/// </summary>
		public bool ShowAuditTrailInDocumentProps
		{
			get { return m_showAuditTrailInDocumentProps; }
		}

		/// <summary>
		/// Whether or not the user can show the auditing information in the folder properties form
		/// </summary>
		public bool ShowAuditTrailInFolderProps
		{
			get { return m_showAuditTrailInFolderProps; }
		}

		/// <summary>
		/// Whether or not the user can change project properties
		/// </summary>
		public bool CanChangeProjectProperties
		{
			get { return m_changeProjectProperties; }
		}

		/// <summary>
		/// Whether or not the user can change project workflow
		/// </summary>
		public bool CanChangeProjectWorkflow
		{
			get { return m_changeProjectWorkflow; }
		}

		/// <summary>
		/// Whether or not the user can change the state of an instance
		/// </summary>
		public bool CanChangeDocumentState
		{
			get { return m_changeDocumentState; }
		}

		/// <summary>
		/// Whether comments are modifiable on any commenting operation
		/// </summary>
		public bool RequireComments
		{
			get { return m_requireComments; }
		}

		/// <summary>
		/// Whether comments are modifiable on check in
		/// </summary>
		public bool AllowCheckinComments
		{
			get
			{
				if (false == m_datasourceSettings.AuditCheckIn)
					return false;
				return m_allowCheckinComments;
			}
		}

		/// <summary>
		/// Whether comments are modifiable on new version creation
		/// </summary>
		public bool AllowNewVersionComments
		{
			get
			{
				if (false == m_datasourceSettings.AuditVersion)
					return false;
				return m_allowNewVersionComments;
			}
		}

		/// <summary>
		/// Whether comments are modifiable on workflow state changes
		/// </summary>
		public bool AllowStateChangeComments
		{
			get
			{
				if (false == m_datasourceSettings.AuditWorkflowState)
					return false;
				return m_allowStateChangeComments;
			}
		}

		/// <summary>
		/// Whether comments are modifiable when final statuses are set
		/// </summary>
		public bool AllowFinalStatusComments
		{
			get
			{
				if (false == m_datasourceSettings.AuditFinalStatus)
					return false;
				return m_allowFinalStatusComments;
			}
		}

		/// <summary>
		/// Whether comments are modifiable on Export
		/// </summary>
		public bool AllowExportComments
		{
			get
			{
				if (false == m_datasourceSettings.AuditExport)
					return false;
				return m_allowExportComments;
			}
		}

		/// <summary>
		/// Whether or not the user can set or change the final status on an instance
		/// </summary>
		public bool CanSetFinalStatus
		{
			get { return m_canSetFinalStatus; }
		}

		/// <summary>
		/// Whether or not the user can remove an instance final status
		/// </summary>
		public bool CanRemoveFinalStatus
		{
			get { return m_canRemoveFinalStatus; }
		}

		/// <summary>
		/// Whether or not the user wants to leave copies of documents in their working directory when Free Document is executed
		/// </summary>
		public bool LeaveLocalCopyOnFree
		{
			get { return m_canLeaveLocalCopyOnFree; }
		}

		/// <summary>
		/// Whether or not the user wants to leave copies of documents in their working directory when Document Check In is executed
		/// </summary>
		public bool LeaveLocalCopyOnCheckIn
		{
			get { return m_canLeaveLocalCopyOnCheckIn; }
		}

		/// <summary>
		/// Whether or not the user wants to always download the latest version when Document Check Out is executed
		/// </summary>
		public bool UseUpToDateCopyOnCheckOut
		{
			get { return m_useUpToDateCopyOnCheckOut; }
		}

		/// <summary>
		/// Whether or not the user wants to always download the latest version when Document Copy Out is executed
		/// </summary>
		public bool UseUpToDateCopyOnCopyOut
		{
			get { return m_useUpToDateCopyOnCopyOut; }
		}

		/// <summary>
		/// Whether or not the user is an administrator in the datasource
		/// </summary>
		public bool IsAdmin
		{
			get { return m_isAdmin; }
		}

		/// <summary>
		/// Username (not description) of the person logged in
		/// </summary>
		public string UserId
		{
			get { return m_userId; }
		}

		/// <summary>
		/// Active interface of DMS the user last logged in to.  Maps to the DMSInterface enum
		/// </summary>
		public int ActiveInterface
		{
			get { return m_activeInterface; }
			set
			{
				m_activeInterface = value;
				SetValue("ActiveInterface", m_activeInterface.ToString());
			}
		}

		/// <summary>
		/// Active view of DMS the user last logged in to.  Maps to the DMSView enum
		/// </summary>
		public int ActiveView
		{
			get { return m_activeView; }
			set
			{
				m_activeView = value;
				SetValue("ActiveView", m_activeView.ToString());
			}
		}

		#endregion
	}
}
