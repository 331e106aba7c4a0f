/*
 * Holds a fixed product name and version; the constructor throws ArgumentException when either one
 * is null or empty.
 */
namespace WSGSharp
{
    public class ProductInfo
    {
        public ProductInfo(string name, string version)
        {
            if (string.IsNullOrEmpty(name)) { throw new System.ArgumentException(nameof(name)); }
            if (string.IsNullOrEmpty(version)) { throw new System.ArgumentException(nameof(version)); }

            Name = name;
            Version = version;
        }

        public string Name { get; }

        public string Version { get; }
    }
}
