/*
 * Reads the two compare paths from the COMPAREFIRSTPATH and COMPARESECONDPATH system variables
 * when constructed, keeping the file name, moniker and version of each. The properties are never
 * refreshed, so callers create a new instance whenever they need current values.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices.Core;
using ODMAManagedArx.MgdUtils;

namespace ODMAManagedArx.DrawingCompare
{
    public class CompareInfoHolder
    {
        public CompareInfoHolder()
        {
            String fileName1, moniker1;
            Version1 = GetVersionFromPathVar("COMPAREFIRSTPATH", out fileName1, out moniker1);
            FileName1 = fileName1;
            Moniker1 = moniker1;

            String fileName2, moniker2;
            Version2 = GetVersionFromPathVar("COMPARESECONDPATH", out fileName2, out moniker2);
            FileName2 = fileName2;
            Moniker2 = moniker2;
        }

        internal static String GetVersionFromPathVar(string pathVariable, out String fileName, out String moniker)
        {
            var path = Application.GetSystemVariable(pathVariable).ToString();
            fileName = System.IO.Path.GetFileName(path);
            moniker = PwPathUtils.GetMoniker(path);
            // A path without a moniker yields an empty version, which callers test with
            // IsNullOrEmpty to skip appending a suffix.
            if (String.IsNullOrEmpty(moniker))
                return "";
            return PwPathUtils.VersionFromMoniker(moniker);
        }

        public String FileName1 { get; private set; }
        public String Version1 { get; private set; }
        public String Moniker1 { get; private set; }
        public String FileName2 { get; private set; }
        public String Version2 { get; private set; }
        public String Moniker2 { get; private set; }
    }
}
