// Stand-in for WPF's PresentationCore (added for the upload service configuration tool's tests, 035): the PNG
// decoder with which the schema verification page turns its embedded status icons into images. It reads the
// stream, refuses what is no PNG, and gives the one frame (the image's bytes); no pixels are drawn here.
using System.Collections.ObjectModel;
using System.IO;

namespace System.Windows.Media.Imaging
{
    [Flags]
    public enum BitmapCreateOptions
    {
        None = 0,
        PreservePixelFormat = 1
    }

    public abstract class BitmapSource : System.Windows.Media.ImageSource
    {
    }

    public sealed class BitmapFrame : BitmapSource
    {
        internal BitmapFrame(byte[] data)
        {
            Data = data;
        }

        internal byte[] Data { get; private set; }
    }

    public abstract class BitmapDecoder
    {
        public virtual ReadOnlyCollection<BitmapFrame> Frames { get; protected set; }
    }

    public sealed class PngBitmapDecoder : BitmapDecoder
    {
        private static readonly byte[] Signature = { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A };

        public PngBitmapDecoder(Stream bitmapStream, BitmapCreateOptions createOptions, BitmapCacheOption cacheOption)
        {
            if (bitmapStream == null)
            {
                throw new ArgumentNullException("bitmapStream");
            }

            var data = new MemoryStream();
            bitmapStream.CopyTo(data);
            var bytes = data.ToArray();
            for (int i = 0; i < Signature.Length; i++)
            {
                if (bytes.Length <= i || bytes[i] != Signature[i])
                {
                    throw new FileFormatException("The image is not a PNG.");
                }
            }

            Frames = new ReadOnlyCollection<BitmapFrame>(new[] { new BitmapFrame(bytes) });
        }
    }
}
