// Stand-in for the maker's Bentley.Logging.Provider.Log4netProvider: configures log4net from the
// log4net section of the given configuration file.
namespace Bentley.Logging.Provider
{
    using System.IO;
    using log4net.Config;

    /// <summary>Log provider that sends the messages to log4net, set up from a configuration file.</summary>
    public class Log4netProvider : ILogInterface
    {
        public Log4netProvider(string configFile)
        {
            XmlConfigurator.Configure(log4net.LogManager.GetRepository(typeof(Log4netProvider).Assembly), new FileInfo(configFile));
        }
    }
}
