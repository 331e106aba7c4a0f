/*
 * Snapshots, at construction, the file name, moniker and version of the two compared drawings from
 * the COMPAREFIRSTPATH and COMPARESECONDPATH system variables. Values never change afterwards, so
 * a new instance is needed to see updated variables.
 */
namespace ODMAManagedArx.DrawingCompare
{
    public class CompareInfoHolder
    {
        public CompareInfoHolder()
        {
            string file1;
            this.Version1 = GetVersionFromPathVar("COMPAREFIRSTPATH", out file1, out string moniker1);
            this.FileName1 = file1;
            this.Moniker1 = moniker1;

            string file2;
            this.Version2 = GetVersionFromPathVar("COMPARESECONDPATH", out file2, out string moniker2);
            this.FileName2 = file2;
            this.Moniker2 = moniker2;
        }

        /// <summary>
        /// The file name always comes from the variable's path; the version is "" when no moniker
        /// is found and otherwise is taken from the moniker.
        /// </summary>
        internal static string GetVersionFromPathVar(string pathVariable, out string fileName, out string moniker)
        {
            var path = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable(pathVariable).ToString();
            fileName = System.IO.Path.GetFileName(path);

            moniker = ODMAManagedArx.MgdUtils.PwPathUtils.GetMoniker(path);
            if (string.IsNullOrEmpty(moniker))
                return "";
            return ODMAManagedArx.MgdUtils.PwPathUtils.VersionFromMoniker(moniker);
        }

        public string FileName1 { get; private set; }
        public string Version1 { get; private set; }
        public string Moniker1 { get; private set; }
        public string FileName2 { get; private set; }
        public string Version2 { get; private set; }
        public string Moniker2 { get; private set; }
    };
}
