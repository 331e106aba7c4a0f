// Stand-in for the maker's discovery client (BUDDI): it resolves a service name and a region code to a URL from a
// local table instead of the discovery service. The table is the file that the environment variable BUDDI_URL_TABLE
// names: one entry a line, "<name> <region code> <url>", blank lines and lines starting with '#' ignored.
using System;
using System.IO;

namespace Bentley.Discovery.Buddi.Client
{
    public partial class BUDDIClient
    {
        public const string TableSetting = "BUDDI_URL_TABLE";

        /// <summary>
        /// The URL of the named service in the region, or null where the table has none.
        /// </summary>
        public string GetUrl(string name, int regionCode)
        {
            string table = Environment.GetEnvironmentVariable(TableSetting);
            if (string.IsNullOrEmpty(table) || !File.Exists(table))
                return null;
            foreach (string line in File.ReadAllLines(table))
            {
                string[] fields = line.Trim().Split(new[] { ' ', '\t' }, 3, StringSplitOptions.RemoveEmptyEntries);
                int region;
                if (fields.Length == 3 && !fields[0].StartsWith("#") && fields[0] == name
                    && int.TryParse(fields[1], out region) && region == regionCode)
                    return fields[2].Trim();
            }
            return null;
        }
    }
}
