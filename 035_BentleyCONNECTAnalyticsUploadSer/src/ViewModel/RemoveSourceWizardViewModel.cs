/*
 * Builds and commits a wizard that removes upload sources. Its page list has a DMS schema cleanup
 * page, then a TMS cleanup page only when the TR database is enabled, then the deletion pages of
 * each plugin that has configured data. Committing runs the selected database cleanups using the
 * connection values held by the base wizard view model. Any failure is shown in a message box and
 * stops the commit; otherwise the base commit runs.
 */
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
  {
  public class RemoveSourceWizardViewModel : ConfigurationWizardViewModel
    {
    public RemoveSourceWizardViewModel (ConfigurationWizardViewModel template, IDatabaseConfiguration databaseConfiguration) : base (template)
      {
      DatabaseConfiguration = databaseConfiguration;
      // Both cleanups start off, so no database is cleaned unless a flag is set true later.
      CleanupDmsDatabase = false;
      CleanupTmsDatabase = false;
      }

    public bool        CleanupDmsDatabase       { get; set; }
    public bool        CleanupTmsDatabase       { get; set; }

    protected override ReadOnlyCollection<WizardPageViewModelBase> CreatePages (ref int nextPageNumber)
      {
      var pages = new List<WizardPageViewModelBase> ();

      pages.Add (new SchemaCleanupDmsPageViewModel (this, nextPageNumber++));

      if (IsTrDatabaseEnabled.Value)
        pages.Add (new SchemaCleanupTmsPageViewModel (this, nextPageNumber++));

      var plugins = Plugins.Get ();

      var pluginsViewAndViewModels = new List<IUploadServiceConfigPluginViewAndViewModel> ();
      foreach (var plugin in plugins)
        {
        // The lambda below increments this copy, and ToArray runs it at once. For example,
        // starting at 3 with two plugin pages, they get 3 and 4, and the next page number becomes
        // 5.
        var nr = nextPageNumber;

        // Matches on exact runtime type; SingleOrDefault throws if two configured sources share a
        // type.
        var configuredUploadSource = PluginsConfigData.SingleOrDefault (x => x.PluginInstance.GetType () == plugin.UploadPluginType);
        if (configuredUploadSource != null)
          {
          var pluginViewAndViewModels = plugin.CreateDeletionWizardPages (configuredUploadSource);
          pages.AddRange (pluginViewAndViewModels.Pages.Select (p => new PluginPageViewModel (p, nr++)).ToArray ());
          nextPageNumber = nr;
          pluginsViewAndViewModels.Add (pluginViewAndViewModels);
          }
        }

      // Holds only plugins that contributed pages.
      PluginsViewAndViewModels = pluginsViewAndViewModels.ToArray ();

      return new ReadOnlyCollection<WizardPageViewModelBase> (pages);
      }

    protected override bool CommitChanges ()
      {
      try
        {
        // The DMS cleanup runs first, so if it throws, the TMS cleanup is skipped.
        if (CleanupDmsDatabase)
          DatabaseConfiguration.CleanupDmsDatabase (DbType.Value, DatabaseServerName.Value, DatabaseName.Value, DatabaseUserName.Value, DatabasePassword.Value);

        if (CleanupTmsDatabase)
          DatabaseConfiguration.CleanupTmsDatabase (TrDatabaseServerName.Value, TrDatabaseName.Value, TrDatabaseUserName.Value, TrDatabasePassword.Value);
        }
      catch (Exception expt)
        {
        MessageBox.Show (expt.Message, Resources.Strings.ApplicationMainWindow_ErrorMsgHeader,
                                    MessageBoxButton.OK, MessageBoxImage.Error);
        // Returning false here skips the base commit.
        return false;
        }

      return base.CommitChanges ();
      }
    }
  }
