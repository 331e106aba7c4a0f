/*
 * Shows the export wizard for an empty document set and walks it from its welcome page to the
 * settings page and back. It checks the title, the button states and that Next on the settings
 * page follows whether a target file name is set.
 */
using System.Linq;
using System.Windows.Forms;
using DmxImportExport;
using DmxImportExport.WizardPages.Export;
using DranoTo;
using Xunit;

namespace DmxImportExport.Tests
{
    public class WizardFormTests
    {
        /// <summary>
        /// Depth-first list of a control's text followed by the texts of all its descendants, so a
        /// label anywhere in the wizard can be found.
        /// </summary>
        static string[] Texts(Control control)
        {
            return new[] { control.Text }.Concat(control.Controls.Cast<Control>().SelectMany(Texts)).ToArray();
        }

        [Fact]
        public void ExportWizardGoesFromItsWelcomeToTheSettingsThatNeedATargetFile()
        {
            var processor = new ExportProcessor(null, null, new KNDocument[0]);
            using (var wizard = new WizardForm(processor))
            {
                wizard.Show();
                Assert.Equal("Export Landmark Data", wizard.Text);
                Assert.Contains("(Export Landmark Data)", Texts(wizard));
                Assert.False(wizard.btnPrew.Enabled);
                Assert.True(wizard.btnCancel.Right <= wizard.btnCancel.Parent.ClientSize.Width, "Cancel lies within the window");

                processor.m_strTargetFilename = "";
                wizard.btnNext.PerformClick();
                Assert.IsType<SettingsExpPage>(wizard.CurrentPage);
                Assert.Contains("Define the export settings.", Texts(wizard));
                Assert.False(wizard.btnNext.Enabled);

                // Going back and re-entering the settings page with a file name set is expected to
                // leave Next enabled.
                wizard.btnPrew.PerformClick();
                processor.m_strTargetFilename = "/tmp/landmarks.dmx";
                wizard.btnNext.PerformClick();
                Assert.True(wizard.btnNext.Enabled);
            }
        }
    }
}
