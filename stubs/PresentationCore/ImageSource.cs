// Stand-in for WPF's PresentationCore (added for the CAD plug-in's DMS ribbon, 111): ImageSource, the type of the
// ribbon buttons' images, and Imaging.CreateBitmapSourceFromHIcon, with which the ribbon turns its icons into
// images. The image keeps the icon's handle; nothing is drawn here.
namespace System.Windows.Media
{
    public abstract class ImageSource
    {
    }
}

namespace System.Windows.Media.Imaging
{
    public class BitmapSizeOptions
    {
        public static BitmapSizeOptions FromEmptyOptions()
        {
            return new BitmapSizeOptions();
        }
    }

    public sealed class IconBitmapSource : BitmapSource
    {
        internal IconBitmapSource(IntPtr icon)
        {
            Icon = icon;
        }

        public IntPtr Icon { get; private set; }
    }
}

namespace System.Windows.Interop
{
    using System.Windows.Media.Imaging;

    public static class Imaging
    {
        public static BitmapSource CreateBitmapSourceFromHIcon(IntPtr icon, Int32Rect sourceRect, BitmapSizeOptions sizeOptions)
        {
            return new IconBitmapSource(icon);
        }
    }
}
