/*
 * Declares plain holders and constants for ProjectWise document lookup. One type keeps a found
 * document's item flags, last-modified time and sequence number, and another keeps a document's
 * path with its ProjectWise id. A static class supplies the fixed attribute names for project and
 * view data. None of the types does more than store what its constructor or setters receive.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Web;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Exceptions;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Bentley.Deliverables.Gateway.Connection;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Login;

namespace Bentley.Deliverables.Gateway
{
    internal class FoundPWDocumentWithDate
    {
        public Int32 ItemFlags;

        public DateTime LastModified;

        public Int32 SequenceNumber;

        public FoundPWDocumentWithDate(Int32 flags, DateTime dateTime, Int32 sequenceNumber)
        {
            ItemFlags = flags;

            LastModified = dateTime;
            
            SequenceNumber = sequenceNumber;
        }
    }

    public class DocumentFullData
    {
        public string Path {get; set;}

        public Guid PWDocumentId {get; set;}
    }

    /// <summary>
    /// Each property returns the same literal on every read, so the names act as constants.
    /// </summary>
    internal static class PWAttributeNames
    {
        public static string PWProjectId
        {
            get { return "PW_PROJ_ID"; }
        }

        public static string PWProjectName
        {
            get { return "PW_PROJ_NAME"; }
        }

        public static string PWProjectStorage
        {
            get { return "PW_PROJ_STORAGE"; }
        }

        public static string PWProjectPath
        {
            get { return "PW_PROJ_PATH"; }
        }

        public static string PWProjectUri
        {
            get { return "PW_PROJ_URI"; }
        }


        /// <summary>
        /// Unlike the PW_PROJ_ names above, the two view names are mixed case and carry no prefix.
        /// </summary>
        public static string TrViewId
        {
            get { return "TrViewId"; }
        }

        public static string TrViewName
        {
            get { return "TrViewName"; }
        }
    }
}
