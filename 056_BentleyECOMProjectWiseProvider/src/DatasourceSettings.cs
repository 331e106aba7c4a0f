using System;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;

namespace Bentley.ECOM.ProjectWiseProvider
{
	/// <summary>
	/// This class reads from the DMSDatasourceSettings ECClass to determine the various datasource-related configuration parameters
	/// </summary>
	public class DatasourceSettings
	{
		private const string KEY = "DMSDatasourceSettings";

		private RepositoryConnection m_connection;
		private BooleanSetting m_displayComponents;
		private SingleSetting<int> m_savedComponentSearchFolder;
		private SingleSetting<int> m_componentImagesFolder;
		private BooleanSetting m_auditCheckIn;
		private BooleanSetting m_auditWorkflowState;
		private BooleanSetting m_auditVersion;
		private BooleanSetting m_auditFinalStatus;
		private BooleanSetting m_auditExport;
		private StringSetting m_defaultPublisherServer;
		private StringSetting m_designCompareAddress;
		private SingleSetting<int> m_queryStringLength;
		private SingleSetting<int> m_versionStringLength;
		private SingleSetting<string> m_defaultEnvironment;

		/// <summary>
		/// Indexed cache of DatasourceSettings for performance
		/// </summary>
		static private Dictionary<string, DatasourceSettings> s_datasourceNameToSettings = new Dictionary<string, DatasourceSettings>();

		/// <summary>
		/// Factory method to create an <see cref="DatasourceSettings"/> instance if it doesn't already exist on the connection
		/// </summary>
		public static DatasourceSettings GetInstance(RepositoryConnection connection)
		{
			if (false == connection.ExtendedData.ContainsKey(KEY))
			{
				string datasourceName = connection.RepositoryIdentifier.Location;
				DatasourceSettings cachedSettings;
				lock (s_datasourceNameToSettings)
				{
					if (false == s_datasourceNameToSettings.ContainsKey(datasourceName))
					{
						s_datasourceNameToSettings.Add(datasourceName, new DatasourceSettings());
					}
					cachedSettings = s_datasourceNameToSettings[datasourceName];
				}

				lock (connection.ExtendedData)
				{
					if (false == connection.ExtendedData.ContainsKey(KEY))
					{
						connection.ExtendedDataValueSetter.Add(KEY, new DatasourceSettings(cachedSettings, connection));
					}
				}
			}

			return connection.ExtendedData[KEY] as DatasourceSettings;
		}

		private DatasourceSettings()
		{
			m_displayComponents = new BooleanSetting("DisplayComponents");
			m_savedComponentSearchFolder = new SingleSetting<int>("SavedComponentSearchFolder");
			m_componentImagesFolder = new SingleSetting<int>("ComponentImagesFolder");
			m_auditCheckIn = new BooleanSetting("AuditCheckIn");
			m_auditWorkflowState = new BooleanSetting("AuditWorkflowState");
			m_auditVersion = new BooleanSetting("AuditVersion");
			m_auditFinalStatus = new BooleanSetting("AuditFinalStatus");
			m_auditExport = new BooleanSetting("AuditExport");
			m_defaultPublisherServer = new StringSetting("DefaultPublisherServer");
			m_designCompareAddress = new StringSetting("DesignCompareAddress");
			m_queryStringLength = new SingleSetting<int>("QueryStringLength");
			m_versionStringLength = new SingleSetting<int>("VersionStringLength");
			m_defaultEnvironment = new SingleSetting<string>("DefaultEnvironment");
		}

		/// <summary>
		/// Creates a copy of a DatasourceSettings instance based on another one
		/// </summary>
		private DatasourceSettings(DatasourceSettings cachedCopy, RepositoryConnection connection)
		{
			m_connection = connection;
			m_displayComponents = cachedCopy.m_displayComponents;
			m_savedComponentSearchFolder = cachedCopy.m_savedComponentSearchFolder;
			m_componentImagesFolder = cachedCopy.m_componentImagesFolder;
			m_auditCheckIn = cachedCopy.m_auditCheckIn;
			m_auditWorkflowState = cachedCopy.m_auditWorkflowState;
			m_auditVersion = cachedCopy.m_auditVersion;
			m_auditFinalStatus = cachedCopy.m_auditFinalStatus;
			m_auditExport = cachedCopy.m_auditExport;
			m_defaultPublisherServer = cachedCopy.m_defaultPublisherServer;
			m_designCompareAddress = cachedCopy.m_designCompareAddress;
			m_queryStringLength = cachedCopy.m_queryStringLength;
			m_versionStringLength = cachedCopy.m_versionStringLength;
			m_defaultEnvironment = cachedCopy.m_defaultEnvironment;
		}

		#region Public Members

		/// <summary>
		/// Whether or not individual components should be displayed
		/// </summary>
		public bool DisplayComponents
		{
			get { return m_displayComponents.GetValue(m_connection); }
		}

		/// <summary>
		/// Item-id of the Query Folder that contains the Saved Queries used to search for Components
		/// </summary>
		public int SavedComponentSearchFolder
		{
			get { return m_savedComponentSearchFolder.GetValue(m_connection); }
		}

		/// <summary>
		/// Item-id of the folder in which component thumbnails are stored
		/// </summary>
		public int ComponentImagesFolder
		{
			get { return m_componentImagesFolder.GetValue(m_connection); }
		}

		/// <summary>
		/// If enabled, prompt for Comments when new versions are checked in.
		/// </summary>
		public bool AuditCheckIn
		{
			get { return m_auditCheckIn.GetValue(m_connection); }
		}

		/// <summary>
		/// If enabled, prompt for Comments when the document lifecycle changes.
		/// </summary>
		public bool AuditWorkflowState
		{
			get { return m_auditWorkflowState.GetValue(m_connection); }
		}

		/// <summary>
		/// If enabled, prompt for Comments when new versions of documents are created.
		/// </summary>
		public bool AuditVersion
		{
			get { return m_auditVersion.GetValue(m_connection); }
		}

		/// <summary>
		/// If enabled, prompt for Comments when documents are converted to a final status.
		/// </summary>
		public bool AuditFinalStatus
		{
			get { return m_auditFinalStatus.GetValue(m_connection); }
		}

		/// <summary>
		/// If enabled, prompt for Comments when an export is made
		/// </summary>
		public bool AuditExport
		{
			get { return m_auditExport.GetValue(m_connection); }
		}

		/// <summary>
		/// The host name of the server where context publisher is located
		/// </summary>
		public string DefaultPublisherServer
		{
			get { return m_defaultPublisherServer.GetValue(m_connection); }
		}

		/// <summary>
		/// The application location for DesignCompare executable
		/// </summary>
		public string DesignCompareAddress
		{
			get { return m_designCompareAddress.GetValue(m_connection); }
		}

		/// <summary>
		/// Length of Exports.Query string that internally tracks the attribute filters that make up the context for an Export
		/// </summary>
		public int QueryStringLength
		{
			get { return m_queryStringLength.GetValue(m_connection); }
		}

		/// <summary>
		/// Length of Exports.Version string that internally tracks the VersionIds of documents that make up the context for a Version Export
		/// </summary>
		public int VersionStringLength
		{
			get { return m_versionStringLength.GetValue(m_connection); }
		}

		/// <summary>
		/// AppConfig key that points to the name of the appconfig section that contains the connection strings to access documents for development and test environments.  
		/// </summary>
		public string DefaultEnvironment
		{
			get { return m_defaultEnvironment.GetValue(m_connection); }
		}

		#endregion
	}

	#region Helper classes

	class SingleSetting<T>
	{
		private T m_value;
		private string m_accessor;
		private DateTime m_lastTouched = DateTime.MinValue;
		private TimeSpan m_expirationPerion = TimeSpan.FromMinutes(5);

		public SingleSetting(string propertyAccessor)
		{
			m_accessor = propertyAccessor;
		}

		public T GetValue(RepositoryConnection connection)
		{
			if (DateTime.Now.Subtract(m_lastTouched) > m_expirationPerion)
			{
				m_value = RetrieveValue(connection);
				m_lastTouched = DateTime.Now;
			}
			return m_value;
		}

		protected virtual T RetrieveValue(RepositoryConnection connection)
		{
			IECPropertyValue pv = RetrievePropertyValue(connection);
			if (null == pv || pv.IsNull)
			{
				return m_value;
			}
			return (T)pv.NativeValue;
		}

		protected IECPropertyValue RetrievePropertyValue(RepositoryConnection connection)
		{
			QueryResults results = null;
			PersistenceService persistenceService = PersistenceServiceFactory.GetService();
			var dmsSchema = persistenceService.LocateSchema(connection, "Bentley_DMS", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestReadCompatible);
			if (null == dmsSchema)
			{
				return null;
			}
			var query = QueryHelper.CreateQuery(dmsSchema, "DMSDatasourceSettings");
			QueryHelper.SelectProperties(query, m_accessor);
			using (results = persistenceService.ExecuteQuery(connection, query))
			{
				if (null != results)
				{
					foreach (IECInstance dmsSettings in results.ElementsInAllPages)
					{
						return dmsSettings[m_accessor];
					}
				}
			}
			return null;
		}
	}

	#endregion
}
