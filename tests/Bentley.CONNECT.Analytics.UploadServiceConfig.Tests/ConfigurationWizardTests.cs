/*
 * Drives the configuration wizard's view models without a window. The main window's add-source
 * command raises OpenDialog, and the test's handler plays the dialog: it walks the pages through
 * MoveNextCommand and commits when the wizard closes with OK. The sources are then read back from
 * service.config. SchemaOfServer takes the place of database access, through a non-public
 * DbConfiguration property or the wizard's constructor, reporting every database as uninstrumented
 * and allowing configuration only on the named server. A second test checks that a blank server
 * name keeps the wizard on the database page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using Xunit;
using Bentley.CONNECT.Analytics.UploadService.Tests;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    /// <summary>
    /// Shares a collection with the other registry tests, so they never run in parallel with this
    /// class.
    /// </summary>
    [Collection("Config plug-in registry")]
    public class ConfigurationWizardTests
    {
        /// <summary>
        /// The main window's "add source": the wizard opens as its dialog (the test plays the dialog's part, as
        /// ShowDialogEventHandler does), walks its pages, and on its close with OK the main window writes the sources.
        /// There is no SQL Server here, so the main window's database seam answers for the schema; and Mono's Dispatcher
        /// cannot hand the background schema check's result back (BeginInvoke(Delegate, object[]) is not implemented),
        /// so the schema page is passed the other way it offers: its database is instrumented.
        /// </summary>
        [Fact]
        public void NewSourceWizardWalksItsPagesInOrderAndWritesTheSourceIntoServiceConfig()
        {
            // Both guards restore the state they found: the config file's contents and the plugin
            // registry key.
            using (new ServiceConfigFileLock())
            using (new ConfigPluginRegistration())
            {
                var main = new ApplicationMainWindowDialogContentViewModel();
                // Set by reflection because the property is non-public; it replaces the main
                // window's database access.
                typeof(ApplicationMainWindowDialogContentViewModel).GetProperty("DbConfiguration", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(main, new SchemaOfServer("dbserver"));
                var walked = new List<Type>();
                // The handler runs inside AddNewSourceCommand.Execute, so the whole walk is over
                // when that call returns.
                main.OpenDialog += (sender, e) =>
                {
                    var wizard = (ConfigurationWizardViewModel)e.DataContext;
                    bool? result = null;
                    // result stays null until the wizard asks to close, which ends the loop.
                    wizard.RequestClose += (s, c) => result = c.DialogResult;
                    while (result == null)
                    {
                        // Each page type is recorded before moving on, so the order can be checked
                        // afterwards.
                        walked.Add(wizard.CurrentPage.GetType());
                        var dbPage = wizard.CurrentPage as DatabaseTypePageViewModel;
                        // Filling the database page is what lets MoveNext leave it.
                        if (dbPage != null) Fill(dbPage, "dbserver");
                        var schemaPage = wizard.CurrentPage as SchemaVerificationPageViewModel;
                        if (schemaPage != null)
                        {
                            // Commits the upgrade confirmation dialog as soon as the schema page
                            // opens it.
                            schemaPage.OpenDialog += (s, confirm) => confirm.CommitCommand.Execute(null); // the upgrade confirmed
                            // Instrumenting calls ConfigureDmsDatabase, which reports Valid for
                            // "dbserver" and so unblocks the page.
                            schemaPage.InstrumentProjectWiseDbCommand.Execute(null);
                        }

                        // The page's display name is the failure message, naming the page that
                        // blocked.
                        Assert.True(wizard.MoveNextCommand.CanExecute(null), wizard.CurrentPage.DisplayName);
                        wizard.MoveNextCommand.Execute(null);
                    }

                    // Only an OK close commits the main dialog, which writes the sources.
                    if (result == true) e.CommitCommand.Execute(null);
                };

                main.AddNewSourceCommand.Execute(null);

                // The six pages, in the order they must appear.
                Assert.Equal(new[] { typeof(WelcomePageViewModel), typeof(DatabaseTypePageViewModel), typeof(TrDatabaseTypePageViewModel),
                    typeof(SchemaVerificationPageViewModel), typeof(ProcessingSchedulePageViewModel), typeof(ConfigurationSummaryPageViewModel) }, walked);
                var sources = ServiceConfiguration.CreateInstance().Read().Single().PluginSources;
                // The source whose plugin is UploadPlugin carries the database settings entered on
                // the database page.
                var projectWise = sources.Single(s => s.PluginInstance is UploadPlugin).SourceConfigurationPlain;
                Assert.Equal("SqlServer", projectWise["dbtype"].InnerText);
                Assert.Equal("dbserver", projectWise["server"].InnerText);
                Assert.Equal("pwdb", projectWise["catalog"].InnerText);
                var transmittals = sources.Single(s => s.PluginInstance is global::TransmittalsPlugin.TransmittalsPlugin);
                // The transmittals source shares the project source's SourceId and its server.
                Assert.Equal(sources.Single(s => s.PluginInstance is UploadPlugin).SourceId, transmittals.SourceId);
                Assert.Equal("dbserver", transmittals.SourceConfigurationPlain["server"].InnerText);
            }
        }

        [Fact]
        public void EmptyServerNameKeepsTheWizardOnTheDatabasePage()
        {
            var service = ServiceConfiguration.CreateInstance().CreateNew();
            // The wizard is built directly over a new source with just UploadPlugin, with
            // SchemaOfServer as its database access.
            var wizard = new ConfigurationWizardViewModel(ServiceConfiguration.CreateInstance().CreateNewSource(service, new[] { new UploadPlugin() }), null, null, new SchemaOfServer("dbserver"));
            // The first move leaves the welcome page.
            wizard.MoveNextCommand.Execute(null);
            var dbPage = Assert.IsType<DatabaseTypePageViewModel>(wizard.CurrentPage);
            // A server name of only whitespace counts as empty.
            Fill(dbPage, " ");

            Assert.False(wizard.MoveNextCommand.CanExecute(null));
            // Executing regardless of CanExecute must still leave the wizard on the same page
            // object.
            wizard.MoveNextCommand.Execute(null);
            Assert.Same(dbPage, wizard.CurrentPage);
        }

        private static void Fill(DatabaseTypePageViewModel page, string server)
        {
            // The database type is chosen by its localized display name.
            page.AvailableDatabaseTypes.Single(o => o.DisplayName == Strings.DatabaseType_SqlServer).IsSelected = true;
            page.DatabaseServerName.Value = server;
            page.DatabaseName.Value = "pwdb";
            page.DatabaseUserName.Value = "pwuser";
            page.DatabasePassword.Value = "secret";
        }

        /// <summary>Stands in for the SQL Server: a new, uninstrumented database; only the named server can be instrumented.</summary>
        private sealed class SchemaOfServer : IDatabaseConfiguration
        {
            private readonly string m_server;

            public SchemaOfServer(string server)
            {
                m_server = server;
            }

            /// <summary>
            /// Reports every database as uninstrumented, whatever the arguments, so the schema page
            /// has to instrument it.
            /// </summary>
            public DatabaseSchemaStatus GetDmsSchemaStatus(DatabaseType dbType, string server, string db, string user, string psswd, DmsOptionalFeatures optionalFeatures)
            {
                return DatabaseSchemaStatus.Uninstrumented;
            }

            public DatabaseSchemaStatus ConfigureDmsDatabase(DatabaseType dbType, string server, string db, string user, string psswd, DmsOptionalFeatures optionalFeatures)
            {
                // Only the server given to the constructor becomes Valid; any other becomes
                // Erroneous.
                return server == m_server ? DatabaseSchemaStatus.Valid : DatabaseSchemaStatus.Erroneous;
            }

            /// <summary>
            /// These throw if reached, so a walk that used them would fail.
            /// </summary>
            public DatabaseSchemaStatus GetTmsSchemaStatus(string server, string db, string user, string psswd) { throw new NotSupportedException(); }
            public DatabaseSchemaStatus CleanupDmsDatabase(DatabaseType dbType, string server, string db, string user, string psswd) { throw new NotSupportedException(); }
            public DatabaseSchemaStatus ConfigureTmsDatabase(string server, string db, string user, string psswd) { throw new NotSupportedException(); }
            public DatabaseSchemaStatus CleanupTmsDatabase(string server, string db, string user, string psswd) { throw new NotSupportedException(); }
            /// <summary>
            /// Reports the Oracle client as present.
            /// </summary>
            public bool CheckOracleClient() { return true; }
        }
    }
}
