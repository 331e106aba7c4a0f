// Stand-in for the CAD host's menu customization files (Autodesk.AutoCAD.Customization): a section with its partial
// menu files and workspaces, held in memory.
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Customization
{
    public class CustomizationSection
    {
        /// <summary>
        /// Reads nothing from the file and starts with empty lists, unlike AutoCAD's, which loads
        /// the named file.
        /// </summary>
        public CustomizationSection(string fileName) { CUIFileName = fileName; PartialCuiFiles = new List<string>(); Workspaces = new List<Workspace>(); }
        public string CUIFileName { get; private set; }
        public List<string> PartialCuiFiles { get; private set; }
        public List<Workspace> Workspaces { get; private set; }
        public bool IsSaved { get; private set; }
        /// <summary>
        /// Writes no file, only sets IsSaved; AutoCAD's saves the customization file.
        /// </summary>
        public bool Save() { IsSaved = true; return true; }
    }

    public class Workspace
    {
        public Workspace(CustomizationSection section) { CustomizationSection = section; }
        public string Name { get; set; }
        public CustomizationSection CustomizationSection { get; private set; }
    }

    /// <summary>A customization package (.cuix): a zip of its parts.</summary>
    public class MenuPackage : System.IDisposable
    {
        private System.IO.Compression.ZipArchive _zip;

        public bool OpenPackageForRead(string fileName)
        {
            try { _zip = System.IO.Compression.ZipFile.OpenRead(fileName); return true; }
            catch (System.Exception) { return false; }
        }

        public System.IO.Stream GetPartStreamForRead(string partName)
        {
            var entry = _zip == null ? null : _zip.GetEntry(partName);
            if (entry == null) return null;
            var copy = new System.IO.MemoryStream();
            using (var s = entry.Open()) s.CopyTo(copy);
            copy.Position = 0;
            return copy;
        }

        public void Dispose() { if (_zip != null) { _zip.Dispose(); _zip = null; } }
    }
}
