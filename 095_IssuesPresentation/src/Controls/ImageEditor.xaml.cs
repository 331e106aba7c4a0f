using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace IssuesPresentation.Controls
{
    /// <summary>
    /// Lets the user draw markup on an image; gives the marked-up image as PNG
    /// </summary>
    public partial class ImageEditor : Window
    {
        public ImageEditor()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The user cancelled the last edit
        /// </summary>
        public static bool Cancelled { get; private set; }

        /// <summary>
        /// Shows the image for markup: the marked-up image as PNG, or null when cancelled
        /// </summary>
        public static byte[] EditImage(BitmapSource source)
        {
            Cancelled = false;
            if (source == null) return null;
            var editor = new ImageEditor();
            editor.image.Source = source;
            editor.ink.Width = source.PixelWidth;
            editor.ink.Height = source.PixelHeight;
            if (editor.ShowDialog() != true)
            {
                Cancelled = true;
                return null;
            }
            var target = new RenderTargetBitmap(source.PixelWidth, source.PixelHeight, 96, 96, PixelFormats.Pbgra32);
            target.Render(editor.canvasGrid);
            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(target));
            using (var stream = new MemoryStream())
            {
                encoder.Save(stream);
                return stream.ToArray();
            }
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
