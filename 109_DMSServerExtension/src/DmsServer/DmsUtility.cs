// The DMS server extension's session and helpers (namespace DmsUtility), whose bodies were native: a session on the
// DMS server API per repository connection, and the helpers the handlers call.
using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Repository;
using Bentley.Logging;

namespace DmsUtility
{
    /// <summary>A session of the DMS server API that serves one repository connection.</summary>
    public class DMSSession
    {
        public DMSSession(ulong handle)
        {
            Handle = handle;
        }

        /// <summary>The session handle of the DMS server API.</summary>
        public ulong Handle { get; }

        /// <summary>The connection this session serves.</summary>
        public RepositoryConnection Connection { get; set; }

        /// <summary>How many folder levels above a document are loaded with it.</summary>
        public int ParentDepth { get; set; }
    }

    /// <summary>Helpers over the DMS server API.</summary>
    public static class Utilities
    {
        /// <summary>A GUID of the DMS server API as a managed GUID (empty for none).</summary>
        public static unsafe Guid ConvertLPCGUIDToGuid(_GUID* guid)
        {
            if (null == guid)
                return Guid.Empty;
            byte[] tail = new byte[8];
            for (int i = 0; i < 8; i++)
                tail[i] = guid->Data4[i];
            return new Guid((int)guid->Data1, (short)guid->Data2, (short)guid->Data3, tail);
        }

        /// <summary>The key of a document: its folder's id and its own.</summary>
        public static string CreateDocumentKey(int projectId, int documentId) => DmsUtilities.CreateDocumentKey(projectId, documentId);

        /// <summary>Throws the DMS error that a status stands for; a status of 0 (or, where allowed, "not found") is no error.</summary>
        public static void ThrowOnError(DMSSession session, int error, bool allowNotFound)
        {
            if (0 == error || (allowNotFound && 100 == error))
                return;
            throw new DMSException(string.Format(CultureInfo.InvariantCulture, "DMS error {0}", error), error, null);
        }

        /// <summary>Whether a folder or a document may be created in the folder with the given key (-1: the top level).</summary>
        public static bool CanCreateItem(RepositoryConnection connection, string parentKey, bool isDocument)
        {
            int parentId;
            if (!int.TryParse(parentKey, NumberStyles.Integer, CultureInfo.InvariantCulture, out parentId))
                return false;
            if (parentId <= 0)
                return !isDocument;
            return FolderExists(parentId);
        }

        public static void EnsureCanCreateItem(RepositoryConnection connection, string parentKey, bool isDocument)
        {
            if (!CanCreateItem(connection, parentKey, isDocument))
                throw new DMSException("An item cannot be created in folder " + parentKey, 50000, null);
        }

        /// <summary>A name for a new folder that no sibling has: "New Folder", "New Folder (2)", ...</summary>
        public static string GenerateNewFolderName(RepositoryConnection connection, string parentKey)
        {
            return UniqueName("New Folder", ChildNames(true, parentKey));
        }

        /// <summary>A name for a new document that no document of the folder has.</summary>
        public static string GenerateNewDocumentName(RepositoryConnection connection, string parentKey)
        {
            return UniqueName("New Document", ChildNames(false, parentKey));
        }

        /// <summary>The description of a new document: its name.</summary>
        public static string GenerateNewDocumentDescription(RepositoryConnection connection, string documentName) => documentName;

        private static string UniqueName(string baseName, ICollection<string> taken)
        {
            string name = baseName;
            for (int i = 2; taken.Contains(name); i++)
                name = string.Format(CultureInfo.InvariantCulture, "{0} ({1})", baseName, i);
            return name;
        }

        private static unsafe bool FolderExists(int folderId)
        {
            _DMSBUFFER* buffer = Module1.aaApi_SelectProjectDataBuffer(0, folderId);
            try
            {
                return Module1.aaApi_DmsDataBufferGetCount(buffer) > 0;
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(buffer);
            }
        }

        private static unsafe ICollection<string> ChildNames(bool folders, string parentKey)
        {
            int parentId;
            int.TryParse(parentKey, NumberStyles.Integer, CultureInfo.InvariantCulture, out parentId);
            _DMSBUFFER* buffer = folders ? Module1.aaApi_SelectProjectDataBuffer(Math.Max(0, parentId), 0) : Module1.aaApi_SelectDocumentDataBuffer(parentId, 0);
            List<string> names = new List<string>();
            try
            {
                int count = Module1.aaApi_DmsDataBufferGetCount(buffer);
                for (int i = 0; i < count; i++)
                    names.Add(new string(Module1.aaApi_DmsDataBufferGetStringProperty(buffer, DmsColumns.Name, i)));
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(buffer);
            }
            return names;
        }
    }

    /// <summary>The columns of the DMS server API's project and document buffers.</summary>
    public static class DmsColumns
    {
        public const int Id = 1;
        public const int ProjectId = 2;
        public const int ProjectGuid = 25;
        public const int DocumentGuid = 47;
        public const int Name = 5;
        public const int Description = 6;
        public const int FileName = 8;
        public const int Version = 9;
        public const int VersionNo = 10;
        public const int OriginalNo = 11;
        public const int State = 12;
        public const int OutUser = 13;
        public const int ParentId = 22;
    }
}

namespace DMSServerExtension
{
    /// <summary>The extension's logger.</summary>
    public static class Log
    {
        public static readonly ILogger Logger = LoggerFactory.createLogger("DMSServerExtension");
    }
}
