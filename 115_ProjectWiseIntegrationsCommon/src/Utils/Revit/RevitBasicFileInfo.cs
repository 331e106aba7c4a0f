using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using OpenMcdf;

namespace ProjectWise.Integrations.Common.Utils.Revit
{
    /// <summary>
    /// Basic file information of a Revit file: the "BasicFileInfo" stream of its compound file, lines "key: value"
    /// </summary>
    public class RevitBasicFileInfo
    {
        const string StreamName = "BasicFileInfo";
        const string WorkSharingKey = "Worksharing";
        const string NotEnabled = "Not enabled";
        readonly Dictionary<string, string> m_properties = new Dictionary<string, string>();

        public RevitBasicFileInfo(string filePath)
        {
            try
            {
                using (RootStorage root = RootStorage.OpenRead(filePath))
                using (CfbStream stream = root.OpenStream(StreamName))
                using (MemoryStream buffer = new MemoryStream())
                {
                    stream.CopyTo(buffer);
                    foreach (string line in Encoding.Unicode.GetString(buffer.ToArray()).Split('\r', '\n'))
                    {
                        int colon = line.IndexOf(':');
                        if (colon <= 0) continue;
                        string key = line.Substring(0, colon).Trim('\0', ' ');
                        if (key.Length > 0 && !m_properties.ContainsKey(key)) m_properties.Add(key, line.Substring(colon + 1).Trim('\0', ' '));
                    }
                    Valid = true;
                }
            }
            catch (Exception)
            {
                Valid = false;
            }
        }

        /// <summary>
        /// The file is a compound file with basic file information
        /// </summary>
        public bool Valid { get; private set; }

        /// <summary>
        /// Worksharing is enabled in the file (a file without the line is not workshared)
        /// </summary>
        public bool WorkShared
        {
            get
            {
                string value;
                return m_properties.TryGetValue(WorkSharingKey, out value) && value != NotEnabled;
            }
        }
    }
}
