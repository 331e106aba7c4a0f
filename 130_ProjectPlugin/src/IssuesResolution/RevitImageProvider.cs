/*
 * Captures the active Revit 3D view as a PNG bitmap. CanProvideImage checks for an active 3D view,
 * ImageName derives the file name from that view, and GetImage exports into a private temporary
 * folder and loads the file back into memory. TempPathNameHolder owns that folder for a single
 * export and deletes it on dispose.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using IssuesPresentation;
using ZalteRenPresentation.Messages;
using ProjectPlugin.Utils;
using Application = ZalteRenPresentation.Application;

namespace ProjectPlugin.IssuesResolution
{
    public class RevitImageProvider : ImageProvider
    {
        /// <summary>
        /// ImageName and GetImage dereference the active document and view without null checks, so
        /// this is meant to be checked first.
        /// </summary>
        public bool CanProvideImage
        {
            get { 
                return null != Application.Instance.UIApp.ActiveUIDocument
                       && null != Application.Instance.UIApp.ActiveUIDocument.ActiveView
                       && Application.Instance.UIApp.ActiveUIDocument.ActiveView.ViewType == ViewType.ThreeD;
            }
        }

        public string ImageName
        {
            get { return RevitUtils.GetFilenameForView(Application.Instance.UIApp.ActiveUIDocument.ActiveView) + ".png"; }
        }

        public System.Windows.Media.Imaging.BitmapImage GetImage()
        {
            using (var tempName = new TempPathNameHolder(ImageName))
            {
                var expOpt = new ImageExportOptions
                {
                    PixelSize = 900,
                    FilePath = tempName.FilePath,
                    HLRandWFViewsFileType = ImageFileType.PNG,
                    ExportRange = ExportRange.VisibleRegionOfCurrentView
                };

                try
                {
                    Application.Instance.UIApp.ActiveUIDocument.Document.ExportImage(expOpt);
                }
                catch
                {
                    // An export failure is shown to the user and yields null, and the using block
                    // still removes the temporary folder.
                    ZalteRenPresentation.Messages.Ump.Provider.MsgBox(
                        LocalizedStrings.RevitImageProvider_GetImage_Cannot_capture_the_current_view_,
                        LocalizedStrings.Error, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                    return null;
                }
                var image = new System.Windows.Media.Imaging.BitmapImage();
                image.BeginInit();
                // The image is read from the first file the export left in the folder rather than
                // from FilePath. Its bytes are copied into a MemoryStream so the bitmap does not
                // depend on the file, which Dispose deletes.
                image.StreamSource = new MemoryStream(File.ReadAllBytes(tempName.FirstExistingFile));
                image.EndInit();
                return image;
            }
        }
        
    }
    public class TempPathNameHolder : IDisposable
    {
        private string _filePath;
        private readonly string _dirPath;

        public TempPathNameHolder(string fileName)
        {
            // A new GUID-named folder under the system temp path keeps each export apart; the file
            // itself is not created here.
            _dirPath = Path.Combine(Path.GetTempPath(),Guid.NewGuid().ToString());
            if (!Directory.Exists(_dirPath))
                Directory.CreateDirectory(_dirPath);
            _filePath = Path.Combine(_dirPath, fileName);
        }

        public string FilePath
        {
            get { return _filePath; }
        }

        public string FirstExistingFile
        {

            get
            {
                return Directory.GetFiles(_dirPath).FirstOrDefault();
            }
        }

        /// <summary>
        /// Deletes the expected file, then the whole folder recursively, which also removes any
        /// other file the export wrote there.
        /// </summary>
        public void Dispose()
        {
            if (File.Exists(_filePath))
                File.Delete(_filePath);
            Directory.Delete(_dirPath, true);
        }
    }
}
