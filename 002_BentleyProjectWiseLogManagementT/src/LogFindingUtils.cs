using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace Bentley.ProjectWise.LogManagementTool
{
    class LogFindingUtils
    {
        /// <summary>
        /// Returns the paths of the logging configuration (log4net) XML files in the folder named by the LogConfigFolder setting. </summary>
        public static List<string> getLogXMLFilePaths()
        {
            string folder = Environment.ExpandEnvironmentVariables(Properties.Settings.Default.LogConfigFolder);
            if (!Directory.Exists(folder))
                return new List<string>();

            return Directory.GetFiles(folder, "*.xml").Where(path => loadLoggingXML(path) != null).ToList();
        }

        /// <summary>
        /// Returns the existing log files that the appenders of the logging configuration XML files write to. </summary>
        public static List<LogFile> getLogFiles()
        {
            List<LogFile> logFiles = new List<LogFile>();
            foreach (string xmlPath in getLogXMLFilePaths())
            {
                foreach (XElement appender in loadLoggingXML(xmlPath).Descendants("appender"))
                {
                    // log4net names the file either as <file value="..."/> or as <param name="File" value="..."/>
                    XElement fileElement = appender.Elements("file").FirstOrDefault()
                        ?? appender.Elements("param").FirstOrDefault(p => string.Equals((string)p.Attribute("name"), "File", StringComparison.OrdinalIgnoreCase));
                    string file = (string)fileElement?.Attribute("value");
                    if (string.IsNullOrWhiteSpace(file))
                        continue;

                    // log4net writes environment variables as ${NAME}
                    file = Environment.ExpandEnvironmentVariables(Regex.Replace(file, @"\$\{(\w+)\}", "%$1%"));
                    string fullPath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(xmlPath), file));
                    LogFile logFile = new LogFile(fullPath, Path.GetFileName(fullPath), xmlPath);
                    if (File.Exists(fullPath) && !logFiles.Contains(logFile))
                        logFiles.Add(logFile);
                }
            }
            return logFiles;
        }

        private static XDocument loadLoggingXML(string path)
        {
            try
            {
                XDocument document = XDocument.Load(path);
                return document.Root.DescendantsAndSelf("log4net").Any() ? document : null;
            }
            catch (XmlException)
            {
                return null;
            }
        }
    }
}
