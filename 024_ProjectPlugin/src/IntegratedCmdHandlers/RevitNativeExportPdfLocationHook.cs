/*
 * Publishes through Revit's own PDF export under a fixed printer name, with no registry lookup and
 * no dialog handling. Preprocess creates a temporary folder for each publish before handing over
 * to the base class, and Cleanup deletes the printed files and that folder before the base
 * cleanup.
 */
using System;
using System.IO;
using DmsApi.Interfaces;
using Microsoft.Win32;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class RevitNativeExportPdfLocationHook : PrintOutputHookBase
    {
        string _temporaryPublishFolder;

        public override string OutputDocExt => ".pdf";

        public RevitNativeExportPdfLocationHook() : base(RevitNativeExportPdfLocationHook.PrinterName)
        {
            NeedsUnlockedFile = false;
        }

        /// <summary>
        /// A constant, so unlike the registry-probed names it is never empty.
        /// </summary>
        public static string PrinterName { get { return "Revit Native Export"; } }

        public override void Preprocess()
        {
            using (new ScopesLogger())
            {
                // A GUID in "N" format gives a unique 32-character folder name under the user's
                // temp path.
                _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                PostponedCheckinFolder = _temporaryPublishFolder;

                try
                {

                    if (!Directory.Exists(PostponedCheckinFolder))
                    {
                        Directory.CreateDirectory(PostponedCheckinFolder);
                    }
                }
                catch
                {
                    //mimic desktop publish and try to publish in same folder as a last resort
                }

                base.Preprocess();
            }
        }


        /// <summary>
        /// A folder that still holds files makes the non-recursive Directory.Delete throw; the
        /// exception is swallowed and base.Cleanup still runs.
        /// </summary>
        protected override void Cleanup()
        {
            using (new ScopesLogger())
            {
                try
                {
                    foreach (var file in ViewsToPrint.Keys)
                    {
                        if (File.Exists(file))
                        {
                            File.Delete(file);
                        }
                    }

                    if (Directory.Exists(PostponedCheckinFolder))
                    {
                        Directory.Delete(PostponedCheckinFolder);
                    }
                }
                catch
                {
                    //mimic desktop publish by leaving temporary files for further cleanup
                }

                base.Cleanup();
            }
        }
    }
}
