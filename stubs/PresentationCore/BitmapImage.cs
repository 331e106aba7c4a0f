// Stand-in for WPF's PresentationCore (System.Windows.Media.Imaging.BitmapImage), which Mono lacks: the members the
// issue service client (114 IssuesProvider) calls to load an image answer. With BitmapCacheOption.OnLoad, EndInit reads
// the whole source stream into memory (the caller disposes the stream right after), as WPF does.
using System.IO;
using System.Reflection;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows.Media.Imaging
{
    public enum BitmapCacheOption
    {
        Default = 0,
        OnLoad = 1
    }

    public class BitmapImage : Freezable
    {
        public BitmapImage()
        {
        }

        /// <summary>An image at a URI (added for the Revit add-ins' ribbon buttons): the URI is kept.</summary>
        public BitmapImage(Uri uriSource)
        {
            UriSource = uriSource;
        }

        public Uri UriSource { get; set; }

        public Stream StreamSource { get; set; }

        public BitmapCacheOption CacheOption { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            if (CacheOption == BitmapCacheOption.OnLoad)
            {
                var copy = new MemoryStream();
                StreamSource.CopyTo(copy);
                copy.Position = 0;
                StreamSource = copy;
            }
        }

        protected override Freezable CreateInstanceCore()
        {
            return new BitmapImage();
        }
    }
}
