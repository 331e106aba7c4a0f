/*
 * Links the transmittals source type to the configuration wizard. A stored source's
 * pluginConfiguration XML is read into a TransmittalsPageViewModelData, and a nested class later
 * builds a new ConfiguredUploadSource from that edited data. The server and datasource share one
 * colon-joined datasource element: they are split on load and joined on save. Database connection
 * settings are not edited here, and GetConfigData carries them over from the previous
 * configuration.
 */
namespace Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;
    using System.Xml.Linq;
    using Bentley.CONNECT.Analytics.ServiceConfigLib;
    using Bentley.CONNECT.Analytics.UploadPluginCommon;
    using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
	using System.Windows.Controls;

    /// <summary>
    /// Wizard plugin service for transmittal source type.
    /// </summary>
    public class Plugin : IUploadServiceConfigPlugin
    {
        /// <summary>
        /// Creates the wizard pages for this plugin.
        /// </summary>
        public IUploadServiceConfigPluginViewAndViewModel CreateConfigurationWizardPages(ConfiguredUploadSource src)
        {
            // A null source means a new one is being set up. The blank source built here has an
            // empty pluginConfiguration root, so every lookup below returns an empty string.
            if (src == null)
            {
                //null - new transmittal source requested: make an empty (dummy) configured source
				// Datasource is in format <instancename>:<datasourcename>
                XElement plugincfg = new XElement("pluginConfiguration");

                // ConfiguredUploadSource takes an XmlElement, so the XElement is serialized and
                // reparsed to obtain one.
                XmlDocument config = new XmlDocument();
                config.LoadXml(plugincfg.ToString());
				// Built with a fresh id, a push limit of 1 (the position GetConfigData fills from
				// MaxItemsPerPush), no publishing schedule, and a task schedule map holding one
				// empty collection entry.
				src = new ConfiguredUploadSource(
					Guid.NewGuid(),
					new global::TransmittalsPlugin.TransmittalsPlugin(),
					1,
					config.DocumentElement,
					new ScheduledRuns[0],
					new Dictionary<string, IList<ScheduledRuns>> { { "collection", new ScheduledRuns[0] } } );
            }

            //load up existing config
            string pwDatasource = GetPluginConfigText(src.SourceConfigurationPlain, "datasource");
			// Only the first two colon-separated parts are kept. Stored "srv:docs" gives server
			// "srv" and datasource "docs", "srv" gives datasource "", and an empty string splits
			// into one empty part, so both values are "".
			string[] split = pwDatasource.Split(':');
			string server = split.Length < 1 ? "" : split[0];
			string datasource = split.Length < 2 ? "" : split[1];

            // The nested initializers set Value on property objects that must already exist on the
            // new data object.
            var vm = new TransmittalsPageViewModelData
            {
                ImsUser = { Value = GetPluginConfigText(src.SourceConfigurationPlain, "bcuser") },
                ImsPassword = { Value = GetPluginConfigText(src.SourceConfigurationPlain, "bcpassword") },
                SyncService = { Value = GetPluginConfigText(src.SourceConfigurationPlain, "configserviceendpoint") },
                ProjectWiseServer = { Value = server },
                ProjectWiseDatasource = { Value = datasource },
                ProjectWiseUser = { Value = GetPluginConfigText(src.SourceConfigurationPlain, "datasourceuser") },
                ProjectWisePassword = { Value = GetPluginConfigText(src.SourceConfigurationPlain, "datasourcepassword") },
                TaskSchedules = src.TaskSchedules
            };
            // No page controls are supplied; the values travel in the data object that
            // GetConfigData reads back.
            return new ViewAndViewModel(new UserControl[0], vm);
        }

		/// <summary>
		/// Creates an instance of IUploadServiceConfigPluginViewAndViewModel that presents a dialog for deleting a data source.
		/// </summary>
		public IUploadServiceConfigPluginViewAndViewModel CreateDeletionWizardPages(ConfiguredUploadSource src)
		{
			// src is not read.
			return new ViewAndViewModelForDelete(new UserControl[0]);
		}

		/// <summary>
		/// Creates the upload plugin if possible.
		/// </summary>
		public IUploadPlugin CreateUploadPlugin()
		{
			return new global::TransmittalsPlugin.TransmittalsPlugin();
		}

		/// <summary>
		/// The type of the uploadplugin object used to upload data.
		/// </summary>
		public Type UploadPluginType
		{
			get { return typeof(global::TransmittalsPlugin.TransmittalsPlugin); }
		}

        /// <summary>
        /// SelectSingleNode takes name as an XPath step relative to node, so only a direct child
        /// element of that name matches. A missing element yields "", never null, which keeps the
        /// Split above from failing.
        /// </summary>
        private static string GetPluginConfigText(XmlNode node, string name)
        {
            var xele = node.SelectSingleNode(name) as XmlElement;
            return xele == null ? "" : xele.InnerText;
        }

        /// <summary>
        /// GetConfigData rebuilds a source from the current values of the data object passed in
        /// here.
        /// </summary>
        internal class ViewAndViewModel : IUploadServiceConfigPluginViewAndViewModel
        {
            public ViewAndViewModel(IEnumerable<UserControl> pages, TransmittalsPageViewModelData viewModelData)
            {
                this.Pages = pages;
                this.ViewModelData = viewModelData;
            }
            
            public IEnumerable<UserControl> Pages { get; private set; }
            public TransmittalsPageViewModelData ViewModelData { get; private set; }

            /// <summary>
            /// Generate configured upload source data based on user input.
            /// </summary>
            public ConfiguredUploadSource GetConfigData(ConfiguredUploadSource mainSrc)
            {
                var vm = ViewModelData;

				//look in old config first, import format might have changed since original creation
				string dbType = GetPluginConfigText(mainSrc.SourceConfigurationPlain, "dbtype");
				// Enum.TryParse is case-sensitive here, so "Oracle" gives Oracle, while "oracle",
				// an unknown name or a missing element gives None. The enum name is written back,
				// so an unrecognized stored value is saved as "None".
				DatabaseType importFormat;
				DatabaseType dbtype = Enum.TryParse(dbType, out importFormat) ? importFormat : DatabaseType.None;

                // server, user, password and catalog are copied unchanged from mainSrc, and the
                // rest comes from the view model. The datasource parts are joined, so "srv" and
                // "docs" become "srv:docs" and two empty values become ":".
                var src = new List<object>
                {
                    new XElement("dbtype", Enum.GetName(typeof(DatabaseType), dbtype)),
                    new XElement("server", GetPluginConfigText(mainSrc.SourceConfigurationPlain, "server")),
                    new XElement("user", GetPluginConfigText(mainSrc.SourceConfigurationPlain, "user")),
                    new XElement("password", GetPluginConfigText(mainSrc.SourceConfigurationPlain, "password")),
                    new XElement("catalog", GetPluginConfigText(mainSrc.SourceConfigurationPlain, "catalog")),
					new XElement("bcuser", vm.ImsUser.Value),
					new XElement("bcpassword", vm.ImsPassword.Value),
					new XElement("configserviceendpoint", vm.SyncService.Value),
					new XElement("datasource", string.Format("{0}:{1}", vm.ProjectWiseServer.Value, vm.ProjectWiseDatasource.Value)),
					new XElement("datasourceuser", vm.ProjectWiseUser.Value),
					new XElement("datasourcepassword", vm.ProjectWisePassword.Value),
                };

                var pluginConfig = new XElement("pluginConfiguration", src.ToArray());
                var config = new XmlDocument();
                config.LoadXml(pluginConfig.ToString());

                // The id, push limit and publishing schedule come from mainSrc, and the task
                // schedules come from the view model data.
                var srcData = new ConfiguredUploadSource(mainSrc.SourceId, new global::TransmittalsPlugin.TransmittalsPlugin(), mainSrc.MaxItemsPerPush, config.DocumentElement, mainSrc.PublishingSchedule, vm.TaskSchedules);

                return srcData;
            }
        }

		/// <summary>
		/// Implementation of IUploadServiceConfigPluginViewAndViewModel that presents a dialog for deleting a data source.
		/// </summary>
		internal class ViewAndViewModelForDelete : IUploadServiceConfigPluginViewAndViewModel
		{
			public ViewAndViewModelForDelete(IEnumerable<UserControl> pages)
			{
				this.Pages = pages;
			}

			public IEnumerable<UserControl> Pages { get; private set; }

			/// <summary>
			/// This class doesn't return any modified data.
			/// </summary>
			public ConfiguredUploadSource GetConfigData(ConfiguredUploadSource mainSrc)
			{
				return null;
			}
		}

    }
}
