/*
 * Builds and parses the underscore-joined string keys used for documents and attribute sheets. A
 * document key is a vault number and a document number, and an attribute sheet key adds a sheet
 * number and a code number to a document key.
 */
using System;
using Bentley.ECOM.PWProvider;
using Bentley.EC.Presentation.Tree;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Parameters;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.ECOM.ProjectWiseProvider
{
	public class DmsUtilities
	{
		/// <summary>
		/// Splits on every '_' and needs exactly two pieces. "3_17" gives vault 3 and document 17,
		/// while a four-part sheet key such as "3_17_5_2" throws ArgumentException, and int.Parse
		/// throws FormatException for a non-numeric piece.
		/// </summary>
		public static void ParseDocumentKey(string instanceID, out int vaultID, out int docID)
		{
            string separator = "_";
            string[] keyStrings = instanceID.Split(separator.ToCharArray());
            if (keyStrings.Length != 2)
            {
                throw new ArgumentException("instanceID must contain 2 id's separated by '_'");
            }

            vaultID = int.Parse(keyStrings[0]);
            docID = int.Parse(keyStrings[1]); 
		}

		/// <summary>
		/// The document code that the Utility call reads is discarded; only the three ids and the
		/// success flag reach the caller.
		/// </summary>
		public static bool TryParseDocumentAttributeSheetKey(string instanceId, out int folderId, out int documentId, out int attributeId)
        {
			DocumentCodeMarker code = new DocumentCodeMarker();
			return Utility.TryParseDocumentAttributeSheetKey(instanceId, out folderId, out documentId, out attributeId, out code);
        }

		public static string CreateDocumentKey(int vaultID, int docID)
		{
			return string.Format("{0}_{1}", vaultID, docID);
		}

		public static string CreateAttributeSheetKey(int projectId, int documentId, int attributeSheetId, DocumentCodeMarker documentCode)
		{
			return CreateAttributeSheetKey( CreateDocumentKey( projectId, documentId), attributeSheetId, documentCode );
		}

		/// <summary>
		/// The code is written as its integer value, so document key "3_17", sheet 5 and a code
		/// whose value is 2 give "3_17_5_2".
		/// </summary>
		public static string CreateAttributeSheetKey( string documentInstanceId, int attributeSheetId, DocumentCodeMarker documentCode )
        {
			return string.Format("{0}_{1}_{2}", documentInstanceId, attributeSheetId, (int) documentCode);
        }
		
		/// <summary>
		/// Returns only the vault part, so "3_17" gives "3".
		/// </summary>
		public static string GetDocumentParentInstanceId(string documentInstanceId)
            {
            int vaultId, docId;
            ParseDocumentKey(documentInstanceId, out vaultId, out docId);
            return vaultId.ToString();
            }
	}
}
