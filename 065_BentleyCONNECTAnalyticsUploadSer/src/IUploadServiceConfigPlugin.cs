/*
 * Contract for an upload-source plug-in: for a ConfiguredUploadSource it builds wizard pages to
 * configure or delete it, each bundle returning its Pages and turning their input into
 * configuration through GetConfigData, and it creates the matching upload plugin.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    public interface IUploadServiceConfigPlugin
    {
        IUploadServiceConfigPluginViewAndViewModel CreateConfigurationWizardPages(ConfiguredUploadSource src);
        IUploadServiceConfigPluginViewAndViewModel CreateDeletionWizardPages(ConfiguredUploadSource src);
        IUploadPlugin CreateUploadPlugin();
        Type UploadPluginType { get; }
    }

    public interface IUploadServiceConfigPluginViewAndViewModel
    {
        IEnumerable<UserControl> Pages { get; }
        ConfiguredUploadSource GetConfigData(ConfiguredUploadSource mainSrc); 
    }
}
