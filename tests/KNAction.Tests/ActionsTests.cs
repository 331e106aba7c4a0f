using System;
using System.IO;
using DranoTo;
using Xunit;

namespace KNAction.Tests
{
    /// <summary>
    /// DranoTo's Actions loads the question-and-answer action from the installation's Actions folder, where the build
    /// puts it.
    /// Needs the native DMS client stand-in (LD_LIBRARY_PATH=build/native), MONO_IOMAP=all and a display.
    /// </summary>
    public class ActionsTests : IDisposable
    {
        readonly string m_dataSource;

        public ActionsTests()
        {
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), true);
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

        // a block of the type added to a map runs these actions (KNDesignMapNodes.Add); under Mono the action's dialog
        // stops in its diff view of the block's texts, whatever they hold: its ini diff first puts an RTF document
        // without text into a RichTextBox, whose SelectedRtf Mono's takes only with text ({\rtf1} throws)
        [Fact]
        public void TheOnCreateActionsOfABlockTypeAreTheLoadedActionsItNames()
        {
            var system = new KNSystem();
            system.InitializeClient();
            var requirement = new DranoTo.NorteVo.NodeType { name = "Requirement", allowedStatus = "" };
            KNNodeType blockType = system.GetClient().AddNodeType(ref requirement);
            Actions actions = system.GetActions();
            var type = new KNLegacyObjectType { Name = "Block approval", ClassName = KNLegacyObjectType.CLASS_QUESTION_ANSWER, Type = "Action" };
            DranoTo.Action approval = actions.AddAction(type, "Approve the block?|Yes|No");
            actions.AddActionForNodeType(blockType.ID, "OnCreate", approval);

            actions.Reload();
            var onCreate = actions.GetActionsForNode(blockType.ID, "OnCreate");
            KNQAAction loaded = Assert.IsType<KNQAAction>(Assert.Single(onCreate));
            Assert.Equal("Approve the block?", loaded.GetDisplayName());
            Assert.Empty(actions.GetActionsForNode(blockType.ID, "OnChange"));
        }
    }
}
