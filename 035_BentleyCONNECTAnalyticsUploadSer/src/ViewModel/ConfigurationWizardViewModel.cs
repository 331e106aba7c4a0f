/*
 * Holds the state of a wizard that edits one upload source: the main database connection, an
 * optional transmittals database, the audit-trail flag, schedules and pages contributed by
 * plugins. The constructors split the configured sources into the single UploadPlugin source and
 * the other plugins' sources. The Model setter parses the source's plugin XML into notification
 * properties and schedule lines. When the dialog closes with a positive result, OnCloseRequest
 * writes those properties back into XML, builds a replacement source, and collects config data
 * from the plugin view models that CreatePages recorded. Schema status properties are reset by the
 * Model setter and updated by the refresh and instrument methods.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using System.Xml;
using System.Xml.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Formatting = Newtonsoft.Json.Formatting;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
	public class ConfigurationWizardViewModel : WizardViewModelBase
	{
		/// <summary>
		/// Copies another wizard's model, plugin data, schedule factory and database configuration,
		/// but passes no selection callback, so the copy never reports selection changes.
		/// </summary>
		public ConfigurationWizardViewModel(ConfigurationWizardViewModel template)
			: this(template.Model, template.PluginsConfigData, null, template.NewScheduleFactory, template.DatabaseConfiguration)
		{
			
		}

		/// <summary>
		/// Single throws unless exactly one source's plugin has the exact type UploadPlugin; the
		/// type test is exact, so a subclass instance goes into the plugin list instead.
		/// </summary>
		public ConfigurationWizardViewModel(ConfiguredUploadSource[] model, Action<IDialogContentViewModel, bool> onSelectionChanged, Func<ScheduledRuns> newScheduleFactory, IDatabaseConfiguration databaseConfiguration)
			: this(model.Single(x => x.PluginInstance.GetType() == typeof(UploadPlugin)), model.Where(x => x.PluginInstance.GetType() != typeof(UploadPlugin)).ToArray(), onSelectionChanged, newScheduleFactory, databaseConfiguration)
		{

		}

		private ConfigurationWizardViewModel(ConfiguredUploadSource model, ConfiguredUploadSource[] pluginModels, Action<IDialogContentViewModel, bool> onSelectionChanged, Func<ScheduledRuns> newScheduleFactory, IDatabaseConfiguration databaseConfiguration)
		{
			// These initializations come before Model is assigned, because the Model setter writes
			// through these properties, including the flags and schema statuses.
			PropertyWithNotification.InitOn(() => DbType, null);
			PropertyWithNotification.InitOn(() => DatabaseServerName, null);
			PropertyWithNotification.InitOn(() => DatabaseUserName, null);
			PropertyWithNotification.InitOn(() => DatabasePassword, null);
			PropertyWithNotification.InitOn(() => DatabaseName, null);
			PropertyWithNotification.InitOn(() => IsSelected, null);
			PropertyWithNotification.InitOn(() => IsTrDatabaseEnabled, null);
			PropertyWithNotification.InitOn(() => IsAuditTrailEnabled, null);

			PropertyWithNotification.InitOn(() => TrDatabaseServerName, null);
			PropertyWithNotification.InitOn(() => TrDatabaseUserName, null);
			PropertyWithNotification.InitOn(() => TrDatabasePassword, null);
			PropertyWithNotification.InitOn(() => TrDatabaseName, null);

			PropertyWithNotification.InitOn(() => ProjectWiseSchemaStatus, null);
			PropertyWithNotification.InitOn(() => TransmittalSchemaStatus, null);
			Model = model;
			PluginsConfigData = pluginModels;

			if (onSelectionChanged != null)
			{
				// Reports this wizard and the new value on every change of IsSelected.
				IsSelected.PropertyChanged += (sender, args) => onSelectionChanged(this, IsSelected.Value);
			}

			RequestClose += OnCloseRequest;
			NewScheduleFactory = newScheduleFactory;
			DatabaseConfiguration = databaseConfiguration;

			Initialize();
		}

		/// <summary>
		/// When DbType is None the list shows the server name, otherwise the database name.
		/// </summary>
		public string ListViewDsName
		{
			get
			{
				const DatabaseType ftpType = DatabaseType.None;

				if (DbType.Value == ftpType)
					return DatabaseServerName.Value;
				else
					return DatabaseName.Value;
			}
		}

		/// <summary>
		/// Hidden rather than Collapsed, so the column keeps its layout space when DbType is None.
		/// </summary>
		public Visibility ListViewServerVisibility
		{
			get
			{
				const DatabaseType ftpType = DatabaseType.None;

				if (DbType.Value == ftpType)
					return Visibility.Hidden;
				else
					return Visibility.Visible;
			}
		}

		public PropertyWithNotification<DatabaseType> DbType { get; set; }
		public PropertyWithNotification<string> DatabaseServerName { get; set; }
		public PropertyWithNotification<string> DatabaseUserName { get; set; }
		public PropertyWithNotification<string> DatabasePassword { get; set; }
		public PropertyWithNotification<string> DatabaseName { get; set; }
		public PropertyWithNotification<bool> IsSelected { get; set; }
		public PropertyWithNotification<bool> IsAuditTrailEnabled { get; set; }
		public PropertyWithNotification<bool> IsTrDatabaseEnabled { get; set; }

		public PropertyWithNotification<string> TrDatabaseServerName { get; set; }
		public PropertyWithNotification<string> TrDatabaseUserName { get; set; }
		public PropertyWithNotification<string> TrDatabasePassword { get; set; }
		public PropertyWithNotification<string> TrDatabaseName { get; set; }

		public ObservableCollection<ScheduleLineViewModel> ProcessingScheduleLines { get; private set; }
		public ObservableCollection<ScheduleLineViewModel> UploadScheduleLines { get; private set; }
		public Func<ScheduledRuns> NewScheduleFactory { get; private set; }
		public IDatabaseConfiguration DatabaseConfiguration { get; set; }

		/// <summary>
		/// Setting a model reloads every connection property from its XML, rebuilds both schedule
		/// collections and marks both schemas Unknown, since the new settings are unverified.
		/// </summary>
		public ConfiguredUploadSource Model
		{
			get { return m_setModel; }
			set
			{
				m_setModel = value;

				IsTrDatabaseEnabled.Value = true;
				IsAuditTrailEnabled.Value = true;
				GetPluginConfig(value.SourceConfigurationPlain, DbType, DatabaseServerName, DatabaseUserName, DatabasePassword, DatabaseName, IsAuditTrailEnabled, IsTrDatabaseEnabled, TrDatabaseServerName, TrDatabaseUserName, TrDatabasePassword, TrDatabaseName);

				UploadScheduleLines = new ObservableCollection<ScheduleLineViewModel>(value.PublishingSchedule.Select(x => new ScheduleLineViewModel(x)));
				// All task schedules are flattened into one list; which task a schedule belonged
				// to is not kept.
				ProcessingScheduleLines = new ObservableCollection<ScheduleLineViewModel>(value.TaskSchedules.SelectMany(t => t.Value.Select(x => new ScheduleLineViewModel(x))));
				ProjectWiseSchemaStatus.Value = DatabaseSchemaStatus.Unknown;
				TransmittalSchemaStatus.Value = DatabaseSchemaStatus.Unknown;
			}
		}

		public ConfiguredUploadSource[] PluginsConfigData { get; set; }
		public IUploadServiceConfigPluginViewAndViewModel[] PluginsViewAndViewModels { get; set; }

		ConfiguredUploadSource m_setModel;

		/// <summary>
		/// Runs only when the dialog result is true; a cancelled dialog leaves Model and
		/// PluginsConfigData untouched.
		/// </summary>
		public void OnCloseRequest(object sender, RequestCloseEventArgs e)
		{
			if (e.DialogResult)
			{
				var xml = FormPluginConfigXml(DbType.Value, DatabaseServerName.Value, DatabaseUserName.Value, DatabasePassword.Value, DatabaseName.Value,
					IsAuditTrailEnabled.Value, IsTrDatabaseEnabled.Value, TrDatabaseServerName.Value, TrDatabaseUserName.Value, TrDatabasePassword.Value, TrDatabaseName.Value);

				var uploadSchedules = UploadScheduleLines.Select(x => x.Model).ToList();
				var taskSchedules = ProcessingScheduleLines.ToList();

				// Each scheduled task name gets its own copy of the full flattened processing
				// list: with tasks A and B holding one schedule each, two lines load and both A
				// and B are saved with two schedules. Duplicate task names make ToDictionary
				// throw.
				var taskSchedulesDictionary = Model.PluginInstance.GetScheduledTaskNames()
													.Select(x => new { Name = x, List = (IList<ScheduledRuns>)taskSchedules.Select(y => y.Model).ToList() })
													.ToDictionary(t => t.Name, t => t.List);

				// Source id, plugin instance and MaxItemsPerPush carry over unchanged; only the
				// configuration XML and the schedules are replaced.
				var model = new ConfiguredUploadSource(Model.SourceId, Model.PluginInstance, Model.MaxItemsPerPush, xml, uploadSchedules, taskSchedulesDictionary);
				// Going through the setter re-parses the XML just built, rebuilds the schedule
				// collections and resets both schema statuses to Unknown.
				Model = model;

				// Relies on CreatePages having filled PluginsViewAndViewModels; plugins that
				// return null are dropped from the result.
				PluginsConfigData = PluginsViewAndViewModels.Select(pluginVvm => pluginVvm.GetConfigData(Model)).Where(cd => cd != null).ToArray();
			}
		}

		/// <summary>
		/// Page order is fixed: five built-in pages, then each plugin's pages, then the summary.
		/// Starting at 1, the built-in pages take 1 to 5, a plugin with two pages takes 6 and 7,
		/// and the summary gets 8.
		/// </summary>
		protected override ReadOnlyCollection<WizardPageViewModelBase> CreatePages(ref int nextPageNumber)
		{
			var rc = new List<WizardPageViewModelBase>();
			rc.Add(new WelcomePageViewModel(nextPageNumber++));
			rc.Add(new DatabaseTypePageViewModel(this, nextPageNumber++));
			rc.Add(new TrDatabaseTypePageViewModel(this, nextPageNumber++));
			rc.Add(new SchemaVerificationPageViewModel(this, nextPageNumber++));
			rc.Add(new ProcessingSchedulePageViewModel(this, nextPageNumber++));

			var plugins = Plugins.Get();

			var views = new List<IUploadServiceConfigPluginViewAndViewModel>();
			foreach (var plugin in plugins)
			{
				// A ref parameter cannot be captured by the lambda below, so the counter is copied
				// into a local and written back afterwards.
				var nr = nextPageNumber;
				var type = plugin.UploadPluginType;
				// Yields null when no configured source matches this plugin's type, and throws if
				// more than one matches.
				var pd = PluginsConfigData.SingleOrDefault(x => x.PluginInstance.GetType() == type);
				var vvm = plugin.CreateConfigurationWizardPages(pd);
				rc.AddRange(vvm.Pages.Select(p => new PluginPageViewModel(p, nr++)).ToArray());
				nextPageNumber = nr;

				views.Add(vvm);
			}
			PluginsViewAndViewModels = views.ToArray();

			rc.Add(new ConfigurationSummaryPageViewModel(this, nextPageNumber++));
			return new ReadOnlyCollection<WizardPageViewModelBase>(rc);
		}

		/// <summary>
		/// Reads child elements of the plugin configuration node into the given properties; absent
		/// elements read as empty strings.
		/// </summary>
		static void GetPluginConfig(XmlElement node, PropertyWithNotification<DatabaseType> dbType, PropertyWithNotification<string> server, PropertyWithNotification<string> user, PropertyWithNotification<string> password,
			PropertyWithNotification<string> catalog, PropertyWithNotification<bool> isAuditTrailCollected, PropertyWithNotification<bool> isTmsAvailable, PropertyWithNotification<string> trServer, PropertyWithNotification<string> trUser,
			PropertyWithNotification<string> trPassword, PropertyWithNotification<string> trCatalog)
		{
			string dbTypeString = GetPluginConfigText(node, "dbtype");
			DatabaseType dbTypeDb;
			// A missing or unrecognised dbtype falls back to None.
			dbType.Value = Enum.TryParse(dbTypeString, out dbTypeDb) ? dbTypeDb : DatabaseType.None;

			server.Value = GetPluginConfigText(node, "server");
			user.Value = GetPluginConfigText(node, "user");
			password.Value = GetPluginConfigText(node, "password");
			catalog.Value = GetPluginConfigText(node, "catalog");

			string sendAuditText = GetPluginConfigText(node, "sendAuditTrail");
			// The audit trail defaults to on only when the element is absent or empty and the type
			// is None; with any other type an empty value means off, and any text other than Y, in
			// any case, means off.
			if ((sendAuditText == "") && (dbType.Value == DatabaseType.None))
			{
				sendAuditText = "Y";
			}
			isAuditTrailCollected.Value = string.Equals("Y", sendAuditText, StringComparison.InvariantCultureIgnoreCase);

			var tn = node.SelectSingleNode("transmittalsServer");
			// The transmittals database counts as enabled just when its node exists; without it
			// the four transmittals properties keep their earlier values.
			isTmsAvailable.Value = (tn != null);
			if (tn != null)
			{
				trServer.Value = GetPluginConfigText(tn, "server");
				trUser.Value = GetPluginConfigText(tn, "user");
				trPassword.Value = GetPluginConfigText(tn, "password");
				trCatalog.Value = GetPluginConfigText(tn, "catalog");
			}
		}

		/// <summary>
		/// Mirrors GetPluginConfig: the type is written by enum name so TryParse reads it back, and
		/// sendAuditTrail is always written as Y or N, so an explicit N survives the defaulting
		/// rule.
		/// </summary>
		static XmlElement FormPluginConfigXml(DatabaseType dbType, string server, string user, string password, string catalog, bool isAuditTrailCollected, bool isTmsAvailable, string trServer, string trUser, string trPassword, string trCatalog)
		{
			var li = new List<object>
			{
				new XElement("dbtype", Enum.GetName(typeof(DatabaseType), dbType)),
				new XElement("server", server),
				new XElement("user", user),
				new XElement("password", password),
				new XElement("catalog", catalog),
				new XElement("sendAuditTrail", isAuditTrailCollected ? "Y" : "N"),
			};

			// When transmittals are disabled their node is omitted, so those settings are not
			// saved.
			if (isTmsAvailable)
			{
				var tmsXml = new XElement(
					"transmittalsServer",
					new XElement("server", trServer),
					new XElement("user", trUser),
					new XElement("password", trPassword),
					new XElement("catalog", trCatalog)
				);

				li.Add(tmsXml);
			}

			var configXml = new XElement(
				"pluginConfiguration",
				li.ToArray()
			);

			// The element is rebuilt through XmlDocument because ConfiguredUploadSource takes an
			// XmlElement, not an XElement.
			var doc = new XmlDocument();
			doc.LoadXml(configXml.ToString());
			return doc.DocumentElement;
		}

		static string GetPluginConfigText(XmlNode node, string name)
		{
			// The cast also yields an empty string when the match is not an element.
			var n = node.SelectSingleNode(name) as XmlElement;
			if (n == null)
				return "";

			return n.InnerText;
		}

		/// <summary>
		/// Uses the UI dispatcher captured by the caller, so it must be called on that thread; the
		/// query runs on a worker and the result is posted back, with Unknown shown meanwhile.
		/// </summary>
		public void OnRefreshTransmittalsDb()
		{
			TransmittalSchemaStatus.Value = DatabaseSchemaStatus.Unknown;

			if (IsTrDatabaseEnabled.Value)
			{
				var dispatcher = Dispatcher.CurrentDispatcher;

				var tt = new System.Threading.Tasks.Task(
					delegate
					{
						// The connection properties are read when the task runs, not when it is
						// started.
						var status = DatabaseConfiguration.GetTmsSchemaStatus(TrDatabaseServerName.Value, TrDatabaseName.Value, TrDatabaseUserName.Value, TrDatabasePassword.Value);
						dispatcher.BeginInvoke(
							new Action(
								delegate
								{
									TransmittalSchemaStatus.Value = status;
								}));
					});

				tt.Start();
			}
			else
			{
				// Disabled transmittals skip the query entirely.
				TransmittalSchemaStatus.Value = DatabaseSchemaStatus.NotRelevant;
			}
		}

		/// <summary>
		/// Unlike the transmittals refresh, this always queries; the optional features follow the
		/// current flags, for example both enabled gives TransmittalsTables combined with
		/// AuditTrailTables.
		/// </summary>
		public void OnRefreshProjectWiseDb()
		{
			ProjectWiseSchemaStatus.Value = DatabaseSchemaStatus.Unknown;

			var optionalFeatures = DmsOptionalFeatures.None;
			if (IsTrDatabaseEnabled.Value)
				optionalFeatures = optionalFeatures | DmsOptionalFeatures.TransmittalsTables;
			if (IsAuditTrailEnabled.Value)
				optionalFeatures = optionalFeatures | DmsOptionalFeatures.AuditTrailTables;

			var dispatcher = Dispatcher.CurrentDispatcher;

			var tt = new System.Threading.Tasks.Task(delegate
							{
								var status = this.DatabaseConfiguration.GetDmsSchemaStatus(this.DbType.Value, this.DatabaseServerName.Value, this.DatabaseName.Value, this.DatabaseUserName.Value, this.DatabasePassword.Value, optionalFeatures);
								dispatcher.BeginInvoke(
									new Action(
										delegate
										{
											this.ProjectWiseSchemaStatus.Value = status;
										}));
							});
			tt.Start();
		}

		public bool CheckOracleClient()
		{
			return DatabaseConfiguration.CheckOracleClient();
		}

		/// <summary>
		/// Runs synchronously on the calling thread with the same feature flags as the refresh; any
		/// exception is shown in a message box and leaves the status Erroneous.
		/// </summary>
		public void OnInstrumentProjectWiseDb()
		{
			var optionalFeatures = DmsOptionalFeatures.None;
			if (IsTrDatabaseEnabled.Value)
				optionalFeatures = optionalFeatures | DmsOptionalFeatures.TransmittalsTables;
			if (IsAuditTrailEnabled.Value)
				optionalFeatures = optionalFeatures | DmsOptionalFeatures.AuditTrailTables;

			DatabaseSchemaStatus status;
			try
			{
				status = DatabaseConfiguration.ConfigureDmsDatabase(DbType.Value, DatabaseServerName.Value, DatabaseName.Value, DatabaseUserName.Value, DatabasePassword.Value, optionalFeatures);
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, Strings.ApplicationMainWindow_ErrorMsgHeader, MessageBoxButton.OK, MessageBoxImage.Hand);
				status = DatabaseSchemaStatus.Erroneous;
			}
			ProjectWiseSchemaStatus.Value = status;
		}

		/// <summary>
		/// Also synchronous; when transmittals are disabled nothing is configured and the status
		/// becomes NotRelevant.
		/// </summary>
		public void OnInstrumentTransmittalsDb()
		{
			if (IsTrDatabaseEnabled.Value)
			{
				DatabaseSchemaStatus status;
				try
				{
				status = DatabaseConfiguration.ConfigureTmsDatabase(TrDatabaseServerName.Value, TrDatabaseName.Value, TrDatabaseUserName.Value, TrDatabasePassword.Value);
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message, Strings.ApplicationMainWindow_ErrorMsgHeader, MessageBoxButton.OK, MessageBoxImage.Hand);
					status = DatabaseSchemaStatus.Erroneous;
				}
				TransmittalSchemaStatus.Value = status;
			}
			else
			{
				TransmittalSchemaStatus.Value = DatabaseSchemaStatus.NotRelevant;
			}
		}

		/// <summary>
		/// Both statuses become Unknown whenever Model is set and are changed only by the refresh
		/// and instrument methods.
		/// </summary>
		internal PropertyWithNotification<DatabaseSchemaStatus> ProjectWiseSchemaStatus { get; set; }
		internal PropertyWithNotification<DatabaseSchemaStatus> TransmittalSchemaStatus { get; set; }
	}
}
