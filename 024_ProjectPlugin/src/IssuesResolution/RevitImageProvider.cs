/*
 * Captures the active Revit 3D view as an in-memory bitmap. GetImage exports the current view to a
 * PNG inside a fresh temporary directory owned by TempPathNameHolder, reads back whichever file
 * the export produced into a MemoryStream, and removes the directory when the using block ends.
 * ImageName and GetImage read the active document and view without null checks, so CanProvideImage
 * must be true before they are called.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Media.Imaging;
using DmsApi.Interfaces;
using PwdiProjectPresentation.Messages;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.IRS;
using ProjectPlugin.IssuesResolution;

// ReSharper disable once CheckNamespace
namespace ProjectPlugin.IssuesResolution
{
    public class RevitImageProvider
    {
        /// <summary>
        /// Post condition: BitmapImage is valid if CanProvideImage is true, else BitmapImage is null.
        /// </summary>
        public bool CanProvideImage => Application.Instance.UIApp.ActiveUIDocument != null &&
                                       Application.Instance.UIApp.ActiveUIDocument.ActiveView != null &&
                                       Application.Instance.UIApp.ActiveUIDocument.ActiveView.ViewType == ViewType.ThreeD;

        /// <summary>
        /// Returns the current issue image name
        /// </summary>
        public string ImageName => RevitUtils.GetFilenameForView(Application.Instance.UIApp.ActiveUIDocument.ActiveView) +
                                   DateTime.Now.ToString("-yyyyMMdd-hhmmss");

        /// <summary>
        /// Returns the current snapshot as BitmapImage
        /// </summary>
        public BitmapImage GetImage()
        {
            // Disposal deletes the export and its directory on every exit path, including the
            // early null return after a failed export.
            using (var tempPaths = new TempPathNameHolder(ImageName))
            {
                // Exports only the active view as a PNG, 900 pixels in size.
                var ieo = new ImageExportOptions
                {
                    PixelSize = 900,
                    FilePath = tempPaths.FilePath,
                    HLRandWFViewsFileType = ImageFileType.PNG,
                    ExportRange = ExportRange.CurrentView
                };

                try
                {
                    //export the active 3d view
                    Application.Instance.UIApp.ActiveUIDocument.Document.ExportImage(ieo);
                }
                catch
                {
                    // An export exception is not rethrown; the user sees an error box and the
                    // caller receives null.
                    Ump.Provider.MsgBox(LocalizedStrings.RevitImageProvider_GetImage_Cannot_capture_the_current_view_, LocalizedStrings.Error,
                        System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                    return null;
                }
                var imageSource = new BitmapImage();
                imageSource.BeginInit();
                // The file is read by directory listing rather than FilePath, so the export may
                // save under a different name. The bytes are copied into memory so the bitmap does
                // not depend on the file, which is deleted at disposal.
                imageSource.StreamSource = new MemoryStream(File.ReadAllBytes(tempPaths.FirstExistingFile));
                imageSource.EndInit();
                return imageSource;
            }
        }
    }

    /// <summary>
    /// Owns a per-call temporary directory named by a new GUID, so repeated exports with the same
    /// ImageName cannot collide.
    /// </summary>
    class TempPathNameHolder : IDisposable
    {
        private readonly string _filePath;

        private readonly string _dirPath;

        public TempPathNameHolder(string fileName)
        {
            _dirPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString());
            if (!Directory.Exists(_dirPath))
                Directory.CreateDirectory(_dirPath);

            _filePath = System.IO.Path.Combine(_dirPath, fileName);
        }

        public string FilePath => _filePath;

        /// <summary>
        /// First file found in the directory, or null if the export wrote none; in that case
        /// File.ReadAllBytes in GetImage throws.
        /// </summary>
        public string FirstExistingFile => Directory.GetFiles(_dirPath).FirstOrDefault();

        public void Dispose()
        {
            if (File.Exists(_filePath))
                File.Delete(_filePath);

            // The recursive delete also removes files the export wrote under names other than
            // _filePath.
            Directory.Delete(_dirPath, true);
        }
    }
}
