// Stand-in for WPF's PresentationFramework (added for the Revit add-in, 057): Application.GetResourceStream, which
// reads a "pack://application:,,,/<assembly>;component/<path>" resource from the assembly's .g.resources, as WPF does.
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;

namespace System.Windows.Resources
{
    public class StreamResourceInfo
    {
        public StreamResourceInfo(Stream stream, string contentType) { Stream = stream; ContentType = contentType; }
        public Stream Stream { get; }
        public string ContentType { get; }
    }
}

namespace System.Windows
{
    public partial class Application
    {
        public static Resources.StreamResourceInfo GetResourceStream(Uri uriResource)
        {
            // A relative URI makes AbsolutePath throw here, unlike WPF, which also takes relative
            // pack URIs; and the result's ContentType is always null, where WPF gives the
            // resource's MIME type.
            string path = Uri.UnescapeDataString(uriResource.AbsolutePath).TrimStart('/');
            int split = path.IndexOf(";component/", StringComparison.OrdinalIgnoreCase);
            if (split < 0)
                throw new IOException("Not a component resource: " + uriResource);
            string assemblyName = path.Substring(0, split);
            string key = path.Substring(split + ";component/".Length).ToLowerInvariant();
            Assembly assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == assemblyName) ?? Assembly.Load(assemblyName);
            using (Stream g = assembly.GetManifestResourceStream(assemblyName + ".g.resources"))
            {
                if (g != null)
                    using (var reader = new ResourceReader(g))
                        foreach (System.Collections.DictionaryEntry entry in reader)
                            if ((string)entry.Key == key)
                                return new Resources.StreamResourceInfo((Stream)entry.Value, null);
            }
            throw new IOException("Cannot locate resource '" + key + "'.");
        }
    }
}
