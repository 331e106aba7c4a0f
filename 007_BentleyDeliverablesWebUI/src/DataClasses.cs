/*
 * Plain data carriers for an import target folder, a document version, the last error, import
 * warnings with their file names, and document names and ids for browsing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Bentley.Deliverables.Gateway;
using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI
{
    public class ImportFolder
    {
        public int TargetFolderId { get; set; }
        public Guid TargetFolderGuid { get; set; }
        public Guid WorkAreaGuid { get; set; }
        public string TargetFolderPath { get; set; }
        public string Error { get; set; }
    }

    public class DocumentVersion
    {
        public Guid DocumentId { get; set; }
        public int VersionNumber { get; set; }
    }

    public class LastProjectWiseError
    {
        public string Message { get; set; }
        public string Details { get; set; }
        public long ErrorId { get; set; }
    }

    /// <summary>
    /// Serialized with the lowercase names "type" and "fileNames".
    /// </summary>
    internal class ImportWarningWithFiles
    {
        [JsonProperty("type")]
        public ImportWarningType Type { get; set; }

        [JsonProperty("fileNames")]
        public IEnumerable<string> FileNames { get; set; }
    }

    public class DocumentAdditionalData
    {
        /// <summary>
        /// Name is the last segment of data.Path, so a path ending in \plans\a.dwg gives a.dwg; the
        /// document id is stored as a string.
        /// </summary>
        public DocumentAdditionalData(DocumentFullData data)
        {
            Name = Path.GetFileName(data.Path);
            PWDocumentId = data.PWDocumentId.ToString();
        }
        public string Name { get; set; }
        public string PWDocumentId { get; set; }
    }

    public class BrowseDocumentsAdditionalData
    {
        /// <summary>
        /// A public field rather than a property; Json.NET still serializes it.
        /// </summary>
        public IEnumerable<DocumentAdditionalData> Docs;
    }
}
