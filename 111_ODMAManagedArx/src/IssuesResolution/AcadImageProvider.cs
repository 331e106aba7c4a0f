/*
 * Captures the active AutoCAD document window as a WPF bitmap and builds a name for it from the
 * drawing, the layout and the current time. CanProvideImage only checks that a document is active.
 * ImageName and GetImage both dereference MdiActiveDocument without checking it, so callers should
 * test CanProvideImage before using either.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Media.Imaging;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace IssuesResolution
{
    public class AcadImageProvider : IssuesPresentation.ImageProvider
    {
        public bool CanProvideImage
        {
            get { return Application.DocumentManager.MdiActiveDocument != null; }
        }


        /// <summary>
        /// Builds the drawing file name without its extension, then " - ", then the current layout
        /// name, then a timestamp suffix. For example, drawing "Plan.dwg" on layout "Layout1" gives
        /// "Plan - Layout1-" followed by the date and time digits.
        /// </summary>
        public string ImageName
        {
            get
            {
                string documentName = Path.GetFileNameWithoutExtension(Application.DocumentManager.MdiActiveDocument.Name);
                string layoutName = LayoutManager.Current.CurrentLayout;
                return $"{documentName} - {layoutName}{DateTime.Now.ToString("-yyyyMMdd-hhmmss")}";
            }
        }

        /// <summary>
        /// Returns null after showing an error box when the capture fails, so callers must handle a
        /// null image.
        /// </summary>
        public BitmapImage GetImage()
        {

            var docWindowSize = Application.DocumentManager.MdiActiveDocument.Window.DeviceIndependentSize;
            // Captures at the window's device-independent size, rounded to whole pixels by
            // Convert.ToUInt32.
            var bmp = Application.DocumentManager.MdiActiveDocument.CapturePreviewImage(Convert.ToUInt32(docWindowSize.Width), Convert.ToUInt32(docWindowSize.Height));
            if (bmp == null)
            {
                MessageBox.Show(ODMAManagedArx.LocalizedStrings.CannotCaptureLayout, ODMAManagedArx.LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                return null;
            }

            using (var stream = new MemoryStream())
            {
                bmp.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                // The stream has to be rewound after Save, because otherwise BitmapImage would
                // start reading at the end and find no data.
                stream.Position = 0;
                var result = new BitmapImage();
                result.BeginInit();
                // According to MSDN, "The default OnDemand cache option retains access to the stream until the image is needed."
                // Force the bitmap to load right now so we can dispose the stream.
                result.StreamSource = stream;
                result.CacheOption = BitmapCacheOption.OnLoad;
                result.EndInit();
                return result;
            }
        }
    }
}
