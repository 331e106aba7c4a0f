/*
 * Checks that IntegrationServices.UpdateAllItems switches only the Project,
 * Application_InitialiseUi_ and Issues buttons of the panel whose title it is given, leaving other
 * buttons and panels alone; the Panel helper builds plain panels to try it on.
 */
using Autodesk.Windows;
using ProjectPlugin;
using ProjectPlugin.Utils;
using Xunit;

namespace ProjectPlugin.Tests
{
    public class IntegrationServicesTests
    {
        static RibbonPanel Panel(string title, params string[] texts)
        {
            var source = new RibbonPanelSource { Title = title };
            foreach (var text in texts)
                source.Items.Add(new RibbonButton { Text = text });
            return new RibbonPanel { Source = source };
        }

        // The integration add-in switches the plug-in's own ribbon buttons (project, attributes, issues) on its
        // panel on and off; other buttons and other panels keep their state.
        [Fact]
        public void UpdateAllItems_SwitchesThePluginButtonsOfTheNamedPanelOnly()
        {
            var tab = new RibbonTab();
            var integration = Panel("DMS", LocalizedStrings.Project, LocalizedStrings.Application_InitialiseUi_,
                LocalizedStrings.Application_InitialiseUi_Issues, "Other");
            // This panel also holds a Project button, so it stays enabled only if the panel title
            // limits the change.
            var other = Panel("Other panel", LocalizedStrings.Project);
            tab.Panels.Add(other);
            tab.Panels.Add(integration);

            IntegrationServices.UpdateAllItems(tab, "DMS", false);

            // Guards against an empty localized string, which would make the button-text checks
            // meaningless.
            Assert.False(string.IsNullOrEmpty(LocalizedStrings.Project));
            Assert.All(new[] { 0, 1, 2 }, i => Assert.False(integration.Source.Items[i].IsEnabled));
            // Index 3 is the "Other" button, which is not one of the plug-in's buttons.
            Assert.True(integration.Source.Items[3].IsEnabled);
            Assert.True(other.Source.Items[0].IsEnabled);

            IntegrationServices.UpdateAllItems(tab, "DMS", true);
            Assert.True(integration.Source.Items[0].IsEnabled);
        }
    }
}
