/*
 * Checks the managed logging front end through AutoMockLogProvider, which is the active provider
 * while it lives and records each entry with severity, namespace and message. Log's static methods
 * route by logger name to that provider. LoggingConfig holds process-wide switches such as the
 * message size limit and the active provider, so a test that changes one puts it back. The last
 * test activates the simple file provider, whose file is named by an environment variable.
 */
using System;
using System.IO;
using System.Linq;
using Bentley.ProjectWise.Logging.Managed;
using Bentley.ProjectWise.Logging.Managed.Utils;
using Xunit;

namespace Bentley.ProjectWise.Logging.Managed.Tests
{
    // One class: the logging library keeps one active provider for the process.
    public class LoggingTests
    {
        [Fact]
        public void MessagesAtEachSeverityReachTheActiveProvider()
        {
            // Constructing the mock makes it the active provider, and disposing it deactivates it,
            // as the checks after the block show.
            using (var provider = new AutoMockLogProvider())
            {
                Assert.True(LoggingConfig.IsProviderActive);
                Log.Fatal("test.each", "f");
                Log.Error("test.each", "e");
                Log.Warning("test.each", "w");
                Log.Info("test.each", "i");
                Log.Debug("test.each", "d");
                Log.Trace("test.each", "t");
                // Six calls give six entries in call order, one per severity from fatal down to
                // trace.
                Assert.Equal(new[] { SEVERITY.LOG_FATAL, SEVERITY.LOG_ERROR, SEVERITY.LOG_WARNING, SEVERITY.LOG_INFO, SEVERITY.LOG_DEBUG, SEVERITY.LOG_TRACE },
                    provider.Log.Select(e => e.Severity).ToArray());
                Assert.Equal("f e w i d t", string.Join(" ", provider.Log.Select(e => e.Message)));
                Assert.All(provider.Log, e => Assert.Equal("test.each", e.Namespace));
            }
            Assert.False(LoggingConfig.IsProviderActive);
            Log.Error("test.each", "after"); // no provider: dropped, no failure
        }

        [Fact]
        public void SeverityBelowTheLoggersLevelIsDropped()
        {
            using (var provider = new AutoMockLogProvider())
            {
                // The level is set for one logger name only: test.level drops INFO but keeps
                // WARNING, while test.other, never set, keeps INFO.
                provider.SetSeverity("test.level", SEVERITY.LOG_WARNING);
                Log.Info("test.level", "dropped");
                Log.Warning("test.level", "kept");
                Log.Info("test.other", "other logger keeps all");
                // DEBUG ranks below WARNING, so it is disabled for that logger too.
                Assert.False(Log.IsSeverityEnabled("test.level", SEVERITY.LOG_DEBUG));
                Assert.Equal(new[] { "kept", "other logger keeps all" }, provider.Log.Select(e => e.Message));
            }
        }

        [Fact]
        public void ScopeLoggerWritesEnterAndLeave()
        {
            using (var provider = new AutoMockLogProvider())
            {
                // The scope writes an enter entry with type, method and line when constructed and
                // a leave entry when disposed. They use ScopeLoggerBase.LoggerName (checked on the
                // first) and TRACE severity (checked on the last), and entries logged inside fall
                // between them.
                using (new ScopeLoggerBase(typeof(LoggingTests), "Run", 42))
                {
                    Log.Info("test.scope", "inside");
                }
                Assert.Equal(new[] { "->ENTERED: " + typeof(LoggingTests) + ".Run line 42", "inside", "<-LEAVING: " + typeof(LoggingTests) + ".Run" },
                    provider.Log.Select(e => e.Message));
                Assert.Equal(ScopeLoggerBase.LoggerName, provider.Log[0].Namespace);
                Assert.Equal(SEVERITY.LOG_TRACE, provider.LastEntry.Severity);
            }
        }

        [Fact]
        public void ADestroyedLoggerIsMadeAnewOnTheNextMessage()
        {
            using (var provider = new AutoMockLogProvider())
            {
                ILogger logger = Log.GetLogger("test.cache");
                // ReleaseLogger gives 0; the first DestroyUncachedLogger gives 0 and a second call
                // on the same logger gives 1.
                Assert.Equal(0, LoggingManager.ReleaseLogger(logger));
                Assert.Equal(0, LoggingManager.DestroyUncachedLogger(logger));
                Assert.Equal(1, LoggingManager.DestroyUncachedLogger(logger));
                // After the destroy, logging under the name still reaches the provider, which
                // shows a new logger is made for it.
                Log.Info("test.cache", "again");
                Assert.Equal("test.cache", provider.LastEntry.Namespace);
            }
        }

        [Fact]
        public void MessagesAreCutToTheMaximumSize()
        {
            using (var provider = new AutoMockLogProvider())
            {
                // SetMaxMessageSize returns the previous limit, here the default, and the finally
                // puts the default back so later messages are not cut.
                Assert.Equal(LoggingConfig.DEFAULT_LOG_MESSAGE_SIZE_, LoggingConfig.SetMaxMessageSize(5));
                try
                {
                    Log.Info("test.size", "abcdefgh");
                }
                finally
                {
                    LoggingConfig.SetMaxMessageSize(LoggingConfig.DEFAULT_LOG_MESSAGE_SIZE_);
                }
                // With the limit at 5, "abcdefgh" keeps its first five characters.
                Assert.Equal("abcde", provider.LastEntry.Message);
            }
        }

        [Fact]
        public void SimpleFileProviderWritesToTheFileTheSettingNames()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".log");
            // PW_LOG_FILE names the file the simple file provider writes to; it is set before
            // activation and cleared in the finally.
            Environment.SetEnvironmentVariable("PW_LOG_FILE", file);
            try
            {
                Assert.Equal(0, LoggingConfig.ActivateProvider(LoggingProviderType.SIMPLEFILE_LOGGING_PROVIDER));
                Log.Warning("test.file", "to the file");
                // The file is read only after deactivation, and the line holds the severity,
                // logger name and message.
                Assert.Equal(0, LoggingConfig.DeactivateProvider());
                Assert.Contains("WARNING test.file: to the file", File.ReadAllText(file));
                // Activating the managed provider type gives a non-zero result here and leaves no
                // provider active.
                Assert.NotEqual(0, LoggingConfig.ActivateProvider(LoggingProviderType.MANAGED_LOGGING_PROVIDER));
                Assert.False(LoggingConfig.IsProviderActive);
            }
            finally
            {
                Environment.SetEnvironmentVariable("PW_LOG_FILE", null);
                File.Delete(file);
            }
        }
    }
}
