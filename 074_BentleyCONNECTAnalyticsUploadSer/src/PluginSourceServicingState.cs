/*
 * Bundles a configured service, one of its upload sources and a new PluginRunState for that pair.
 * Unlike the other two properties, the run state can be replaced after construction.
 */
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    class PluginSourceServicingState
        {
        public PluginSourceServicingState(ConfiguredUploadService service, ConfiguredUploadSource source)
            {
            Source = source;
            Service = service;

            // Each instance starts with its own run state, and so with its own analytics token
            // provider factory.
            PluginRunInformation = new PluginRunState();
            }

        public PluginRunState PluginRunInformation
            {
            get;
            set;
            }

        public ConfiguredUploadService Service
            {
            get;
            private set;
            }

        public ConfiguredUploadSource Source
            {
            get;
            private set;
            }
        }
    }
