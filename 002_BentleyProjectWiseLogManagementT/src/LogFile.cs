/*
 * Describes one log file by full path and name, with an optional config path and a selection flag
 * that starts as true.
 */
using System;

namespace Bentley.ProjectWise.LogManagementTool
{
    public class LogFile
    {
        public string FullPath { get; private set; }
        public string FileName { get; private set; }
        public string ConfigFilePath { get; private set; }
        public Boolean IsSelected { get; set; }

        public LogFile(string fullPath, string fileName, string configFilePath = null)
        {
            this.FullPath = fullPath;
            this.FileName = fileName;
            this.ConfigFilePath = configFilePath;
            this.IsSelected = true;
        }

        /// <summary>
        /// Equality uses only FullPath, compared case-sensitively, and matches GetHashCode, so the
        /// same path with different other fields still counts as one file.
        /// </summary>
        public override bool Equals(object obj)
        {
            LogFile other = obj as LogFile;
            if (other == null)
            {
                return false;
            }
            return other.FullPath.Equals(this.FullPath);
        }
        public override int GetHashCode() => FullPath.GetHashCode();
    }
}
