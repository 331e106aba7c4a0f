/*
 * Models nodes of the ODS tree and the data carried by ODS custom views, documents and related
 * documents. OdsNode turns its integers into a typed key of seven slash-separated fields or into a
 * moniker, and Parse rebuilds a node from such a key or from an "OdsRoot" key. ODSApi helpers
 * build a per-connection temporary working folder and resolve category entries for a custom view
 * item. That resolution runs under an optional credentials scope taken from the connection's
 * extended data.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using Bentley.EC.Persistence;
using Bentley.ECSystem;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Repository;
using System.Text.RegularExpressions;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Session;
using System.Threading;
using Bentley.ECSystem.Extensibility;
using Bentley.ECObjects.Instance;
using Bentley.Collections;

namespace DMSServerExtension
{
    public partial class OdsNode
	   {
	   /// <summary>
	   /// Node type codes stored in nodeType; Parse uses -1, the same value as INVALID, for root
	   /// nodes.
	   /// </summary>
	   public static int INVALID = -1;
	   public static int DEFINITION = 0; 
	   public static int INSTANCE_OLD = 1;
	   public static int CRITERIA = 2;
	   public static int FOLDER = 3;
	   public static int INSTANCE = 4;
	   public static int DOCUMENTFOLDER = 5;

	   public int nodeType;
	   public int ID;
	   public int classId;
	   public int instanceId;
	   public int projectId;
	   public int parentNodeClassId;
	   public int parentNodeInstId;

	   /// <summary>
	   /// Location, then a component spec; for location "srv" and folder ID 12 GetMoniker yields
	   /// pw:\\srv\Components\nodeid=12.
	   /// </summary>
	   static string MONIKER_FORMAT = @"pw:\\{0}\Components\{1}";
	   RepositoryConnection connection;
	   string label;


	   public OdsNode (RepositoryConnection connection, int nodeType, string label, int ID, int classId, int instanceId, int projectId, int parentNodeClassId, int parentNodeInstId)
	      {
	      this.connection = connection;
	      this.nodeType = nodeType;
	      this.label = label;
	      this.ID = ID;
	      this.classId = classId;
	      this.instanceId = instanceId;
	      this.projectId = projectId;
	      this.parentNodeClassId = parentNodeClassId;
	      this.parentNodeInstId = parentNodeInstId;
	      }

	   /// <summary>
	   /// Leaves every integer field at 0 and the label null; Parse fills the fields afterwards.
	   /// </summary>
	   public OdsNode (RepositoryConnection connection)
	      {
	      this.connection = connection;
	      }


	   ///------------------------------------------------------------------------------------	
	   public bool IsInstanceNode
	      {
	      // Both the old and the current instance codes count as instance nodes.
	      get { return ((nodeType == OdsNode.INSTANCE_OLD) || (nodeType == OdsNode.INSTANCE)); }
	      }
	   ///------------------------------------------------------------------------------------	
	   public bool IsOdsFolderNode
	      {
	      get { return (nodeType == OdsNode.FOLDER); }
	      }
	   ///------------------------------------------------------------------------------------	
	   public string Label
	      {
	      get { return label; }
	      set { label = value; }
	      }
	   ///------------------------------------------------------------------------------------
	   public ECTypedKey MakeKey()
	      {
	      // Document folder keys carry only projectId, in a different schema and class from the
	      // other node kinds.
	      if (nodeType == OdsNode.DOCUMENTFOLDER)
		 return new ECTypedKey (Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, "Bentley_DMS", "DMSFolder", projectId.ToString ());
	      else if (nodeType == OdsNode.FOLDER)
		 {
		 // The seven integers go in the order Parse reads them, e.g. type 3, ID 12, project 7 and
		 // zeros elsewhere give "3/12/0/0/7/0/0"; the label is not encoded.
		 return new ECTypedKey ("pwgui", "ODSFolder", String.Format ("{0}/{1}/{2}/{3}/{4}/{5}/{6}", nodeType, ID, classId, instanceId, projectId, parentNodeClassId, parentNodeInstId));
		 }
	      else
		 return new ECTypedKey ("pwgui", "ODSComponent", String.Format ("{0}/{1}/{2}/{3}/{4}/{5}/{6}", nodeType, ID, classId, instanceId, projectId, parentNodeClassId, parentNodeInstId));
	      }

	   ///------------------------------------------------------------------------------------
	   public string GetMoniker()
		  {
		  // Folders use their ID and instances their class/instance pair, e.g.
		  // classid=5,instanceid=9; every other node type has no moniker and gets null.
		  if (nodeType == OdsNode.FOLDER)	
			 return String.Format (MONIKER_FORMAT, connection.RepositoryIdentifier.Location, "nodeid=" + ID);
		  else if (nodeType == OdsNode.INSTANCE || nodeType == OdsNode.INSTANCE_OLD)
			 return String.Format (MONIKER_FORMAT, connection.RepositoryIdentifier.Location, 
				"classid=" + classId + ",instanceid=" + instanceId);

		  return null;
		  }

	   ///------------------------------------------------------------------------------------
	   public static OdsNode Parse (RepositoryConnection connection, ECTypedKey key)
	      {
	      // Verify the result's key and parse it.
	      if (!OdsNodeHelper.IsValidKey(key))
		 throw new ArgumentException (String.Format ("Wrong key {0} for Ods tree node", key.ToString ()));

	      OdsNode node = new OdsNode (connection);
	      string[] parts = key.InstanceId.Split ('/');

	      if (null != parts)
		 {
		 // A root key is "OdsRoot" alone or with two more parts; the second part is ignored and
		 // the third is parsed as the project ID, e.g. "OdsRoot/x/42" gives projectId 42.
		 if (parts.Length == 3 || parts.Length == 1)
		    {
		    if (parts[0] == "OdsRoot")
		       {
		       node.nodeType = -1;
		       if (parts.Length == 3)
			  node.projectId = int.Parse (parts[2]);
		       return node;
		       }
		    }
		 // Seven parts are read back in MakeKey order; a non-numeric part makes int.Parse throw
		 // FormatException, and the label stays null.
		 if (parts.Length == 7)
		    {
		    node.nodeType = int.Parse (parts[0]);
		    node.ID = int.Parse (parts[1]);
		    node.classId = int.Parse (parts[2]);
		    node.instanceId = int.Parse (parts[3]);
		    node.projectId = int.Parse (parts[4]);
		    node.parentNodeClassId = int.Parse (parts[5]);
		    node.parentNodeInstId = int.Parse (parts[6]);
		    }
		 else
		    throw new ArgumentException (String.Format ("Wrong key {0} for Ods tree node", key.ToString ()));
		 }

	      // Only a 7-part key reaches this return; root keys return earlier and every other length
	      // throws.
	      return node;
	      }
	   ///------------------------------------------------------------------------------------	
	   public static bool IsValidKey(ECTypedKey key)
		  {
		  return (OdsNodeHelper.IsValidKey (key));
		  }
	   }


    /// <summary>
    /// Names one category and the class/instance pair it belongs to.
    /// </summary>
    public class InstanceCatEntry
	   {
	   public string categoryName;
	   public int classId;
	   public int instanceId;
	   }

    public class OdsCustomView
	   {
	   /// <summary>
	   /// Codes for where a custom view is displayed.
	   /// </summary>
	   public static int ODS_CUSTOMVIEW_PROPERTIES = 0;
	   public static int ODS_CUSTOMVIEW_SEPARATECATEGORY = 1;
	   public static int ODS_CUSTOMVIEW_SINGLECATEGORY = 2;
	   public static int ODS_CUSTOMVIEW_SEPARATEGRID = 3;

	   public int id;
	   public int lDisplayLocation;
	   public string tchLabel;
	   public string tchName;
	   public string tchValue;
	   public int lFlags;
	   public InstanceCatEntry[] categories;
	   }

    public class OdsDocuments
	   {
	   public Guid guid;
	   public string strName;
	   public string strNativeId;
	   public int lNativeIdType;
	   public int lVaultId;
	   public int lDocId;
	   };

    public class OdsRelatedDocuments
	   {
	   public string[] documentIds;
	   public string strName;
	   };

    public partial class ODSApi
	   {
     #region HELPERS
	   /// <summary>
	   /// Builds "&lt;location&gt;_&lt;user label&gt;" with each invalid file-name character
	   /// replaced by '_'; e.g. "srv:ds" and "user1" give "srv_ds_user1" on Windows. The folder
	   /// sits under the temp path and is created if missing.
	   /// </summary>
	   static string OdsWorkDir(RepositoryConnection connection)
		  {
		  string workingDir = connection.RepositoryIdentifier.Location + "_" + connection.UserLabel;
		  char[] invalidChars = Path.GetInvalidFileNameChars();
		  for (int i = 0; i < invalidChars.Length; i++)
			 {
			 char l = invalidChars[i];
			 workingDir = workingDir.Replace(l, '_');
			 }
		  string odsTempFolder = Path.Combine(Path.GetTempPath(), workingDir);
		  if (!Directory.Exists(odsTempFolder))
			 Directory.CreateDirectory(odsTempFolder);
		  return (odsTempFolder);
		  }
	   unsafe private static InstanceCatEntry[] getCategories
		  (RepositoryConnection connection, 
		   int lClassId,
		   int lInstanceId,
		   odscustomviewitem* pCustomViewItem)
		  {
		  if (null == pCustomViewItem)
			 throw new ArgumentNullException("pCustomViewItem");
		  // Fetches the connection's DMS session with true as its second argument, unlike
		  // OnConnectionOpened, which passes false.
		  DmsUtility.DMSSession session = DMSRepositoryProvider.GetDMSSession(connection, true);
		  IDisposable impersonator = null;
        ICredentialsSwitch switcher= null;
        // If the connection's extended data holds a credentials switch under
        // "ProcessCredentialsProvider", the rest runs inside its credentials scope, disposed in
        // the finally block.
        if (connection.ExtendedData.TryGetValueAs<ICredentialsSwitch>("ProcessCredentialsProvider", out switcher))
            {
           impersonator = switcher.GetCredentialsScope();
           }
		  try
			 {
             // The working folder is set before either branch, so both kinds of view see it.
             SetOdsWorkingDir(connection, session);
             // Display type 0 yields one entry built from the first column formula; 1 runs a saved
             // query and yields one category per instance; any other value throws after the scope
             // is disposed.
             if (pCustomViewItem->displayType == 0)
				{
				InstanceCatEntry entry = makeSingleComponentCategory(session, lClassId, lInstanceId, pCustomViewItem->col1Formula);
				return (new InstanceCatEntry[] { entry });
				}
			 else if (pCustomViewItem->displayType == 1)
				return (executeSavedOdsQueryAndGetCategoryPerInstance(session, lClassId, lInstanceId, pCustomViewItem));
			 throw new ArgumentException ("pCustomViewItem - view type unrecognized");
			 }
		  finally
			 {
			 if (null != impersonator)
				impersonator.Dispose();
			 }
		  }
#endregion HELPERS

#region Private Variables and declarations
	   /// <summary>
	   /// Group 1 captures the digits after '#', group 2 the text inside @"...", and group 3 a run
	   /// of non-space characters after '@'; e.g. "#12" captures "12".
	   /// </summary>
	   static Regex odsFormatStrParser = new Regex(@"\#(\d+)|@""([^""]+)""|@([^ ]+)");
	   static ReaderWriterLock s_initializationLock = new ReaderWriterLock ();
#endregion Private variables and declarations
	   }
    } // DMSServerExtension
