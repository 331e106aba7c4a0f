using System;
using System.IO;
using DranoTo;
using Xunit;

namespace KNAction.Tests
{
    /// <summary>
    /// DranoTo's Actions loads the question-and-answer action from the installation's Actions folder.
    /// Needs the native DMS client stand-in (LD_LIBRARY_PATH=build/native), MONO_IOMAP=all and a display.
    /// </summary>
    public class ActionsTests : IDisposable
    {
        readonly string m_dataSource;

        public ActionsTests()
        {
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            Directory.CreateDirectory(Path.Combine(installDir, "Actions"));
            File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), true);
            File.Copy(Path.Combine(installDir, "KNAction.dll"), Path.Combine(installDir, "Actions", "KNAction.dll"), true);
            m_dataSource = Path.Combine(Path.GetTempPath(), "knaction-ds-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(m_dataSource);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_dataSource);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Directory.Delete(m_dataSource, true);
        }

        [Fact]
        public void QuestionActionIsCreatedFromItsOldClassName()
        {
            new KNSystem().InitializeClient();
            Actions actions = new KNSystem().GetActions();

            KNLegacyObjectType type = new KNLegacyObjectType();
            type.Name = "Approval";
            type.ClassName = KNLegacyObjectType.CLASS_QUESTION_ANSWER;
            type.Type = "Action";
            DranoTo.Action action = actions.AddAction(type, "Approve the change?|Yes|No");

            Assert.IsType<KNQAAction>(action);
            Assert.Equal("Approve the change?", action.GetDisplayName());
            Assert.Same(action, actions.GetAction("Approval"));
        }
    }
}
