// Own classes of Bentley.CS.Shared whose declarations were missing: the plug-in that the client's providers serve, and
// the base of its persistence provider.
using Bentley.EC.Persistence;
using Bentley.ECSystem;
using Bentley.ECSystem.Session;

namespace Bentley.CS.Shared
{
    /// <summary>The plug-in of the DMS providers, on the client as on the server.</summary>
    public static class Constants
    {
        public const string PLUGIN_ID = "Bentley.ECOM.ProjectWiseProvider";
        public const string PLUGIN_NAME = "ProjectWise";
    }

    /// <summary>The base of the client's persistence provider: it serves the DMS providers' plug-in.</summary>
    public abstract class SharedPersistenceProvider : PersistenceProvider
    {
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession session) => new ECPluginIdentifier(Constants.PLUGIN_ID, Constants.PLUGIN_NAME);
    }
}
