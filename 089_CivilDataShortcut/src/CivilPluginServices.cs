/*
 * Builds a Data Shortcuts project panel in the PWRibbon integration with four buttons (open,
 * import, export and repair references), and hands teardown to Module1.ReleaseIntegration. Load is
 * static, while Terminate needs an instance.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using System.Windows.Controls.Ribbon;
using Autodesk.AutoCAD.Windows;

namespace CivilDataShortcut
{
    /// <summary>
    /// Implements class that operatures with initialization and termination of the Civil Data Shortcuts module  
    /// </summary>
    public class CivilPluginServices
    {
        /// <summary>
        /// Terminates the Civil Data Shortcuts  application.
        /// </summary>
        public void Terminate()
        {
            // Terminate does nothing else, so all release work rests in this call.
            Module1.ReleaseIntegration();
        }

        /// <summary>
        /// Loads the Civil Data Shortcuts module.
        /// </summary>
        /// <remarks>
        /// Performs creation of ribbon integration elements.
        /// </remarks>
        internal static void Load()
        {
            // Buttons are added only when CreatePanel returns true. Otherwise Load leaves the
            // ribbon untouched and skips validation and placement too.
            if (ODMAManagedArx.PWRibbon.Instance.CreatePanel(LocalizedStrings.DSProject))
            {
                // Each button names its panel with the same LocalizedStrings.DSProject value used
                // to create it, so a different string here would target another panel.
                ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(LocalizedStrings.DSProject,
                                                        LocalizedStrings.Open,
                                                        LocalizedStrings.OpenProjectDescription,
                                                        "dsopenproject", "ID_Open", "ID_DSOpen");
                ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(LocalizedStrings.DSProject,
                                                        LocalizedStrings.Import,
                                                        LocalizedStrings.ImportProjectDescription,
                                                        "dsimport", "ID_DMSImport", "ID_DSImport");
                ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(LocalizedStrings.DSProject,
                                                        LocalizedStrings.Export,
                                                        LocalizedStrings.ExportProjectDescription,
                                                        "dsexport", "ID_DMSExport", "ID_DSExport");
                // Unlike the first three buttons, this one takes its label and description from
                // Presentation.LocalizedStrings.
                ODMAManagedArx.PWRibbon.Instance.AddButtonToPanel(LocalizedStrings.DSProject,
                                                       Presentation.LocalizedStrings.RepairAllDsReferences,
                                                       Presentation.LocalizedStrings.RepairAllDsReferencesDescription,
                                                       "dsrepair", "ID_Attach", "ID_DSRepair");
                // Runs only after all four buttons exist, so the check covers the finished panel.
                ODMAManagedArx.PWRibbon.Instance.ValidatePanelState(LocalizedStrings.DSProject);
                // Runs last, once the panel is built and validated.
                ODMAManagedArx.PWRibbon.Instance.RestoreIntegrationPanelPlace();
            }
        }
    }


}
