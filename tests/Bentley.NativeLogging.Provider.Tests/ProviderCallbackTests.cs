/*
 * Checks the interop entry points that native code calls. A logger is made for a namespace, a
 * warning passed through it lands in a log4net MemoryAppender under that namespace at Warn level,
 * and the severity checks follow the root level. The class is unsafe because the entry points take
 * char and context pointers.
 */
using System.Linq;
using Bentley.NativeLogging.Provider;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Core;
using log4net.Repository.Hierarchy;
using Xunit;

namespace Bentley.NativeLogging.Provider.Tests
{
    public unsafe class ProviderCallbackTests
    {
        // The native provider asks for a logger of a namespace, then hands it messages by severity: they reach the
        // managed logger of that namespace, at the matching level.
        [Fact]
        public void NativeMessagesReachTheManagedLoggerOfTheirNamespace()
        {
            var memory = new MemoryAppender();
            var repository = (Hierarchy)LogManager.GetRepository(typeof(Bentley.Logging.LoggerFactory).Assembly);
            BasicConfigurator.Configure(repository, memory);
            // With the root at Info, errors pass and debug messages do not, and the two severity
            // checks rely on this.
            repository.Root.Level = Level.Info;

            // context starts as null and is filled through its address by the logger call, which
            // the test expects to return 0; fixed pins each string while its pointer is in use.
            ILogProviderContext* context = null;
            fixed (char* nameSpace = "Native.Client")
                Assert.Equal(0, Module1.Bentley_NativeLogging_Provider_ManagedInteropProvider_getOrCreateLogger(null, nameSpace, &context));
            fixed (char* warning = "disk almost full")
                Module1.Bentley_NativeLogging_Provider_ManagedInteropProvider_logMessages(null, context, SEVERITY.LOG_WARNING, warning);

            Assert.True(Module1.Bentley_NativeLogging_Provider_ManagedInteropProvider_isSeverityEnabled(null, context, SEVERITY.LOG_ERROR));
            Assert.False(Module1.Bentley_NativeLogging_Provider_ManagedInteropProvider_isSeverityEnabled(null, context, SEVERITY.LOG_DEBUG));
            // Single also proves that the severity checks logged nothing themselves.
            LoggingEvent logged = memory.GetEvents().Single();
            Assert.Equal(new object[] { "Native.Client", Level.Warn, "disk almost full" }, new object[] { logged.LoggerName, logged.Level, logged.RenderedMessage });
        }
    }
}
