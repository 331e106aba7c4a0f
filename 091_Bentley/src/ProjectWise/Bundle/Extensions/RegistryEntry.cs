/*
 * One registry value to read: subkey path, value name and view.
 */
namespace Bentley.ProjectWise.Bundle.Extensions
{
    public class RegistryEntry
    {
        public string Key { get; set; }
        public string Name { get; set; }
        public bool Win64 { get; set; }
    }
}
