/*
 * Adapts the base PW repository provider to DMS sessions. When a connection opens, it links that
 * connection to its DMS session. When a connection is closed or dropped, it evicts the connection
 * from the base provider's cache. It also shuts down the native API on uninitialization, describes
 * the four login fields a client fills in, and resolves a location string to one of the known
 * repositories. The repository list, its loaded flag and its refresh time are per-instance state;
 * the constructor starts them as an empty, unloaded list.
 */
using System;
using System.Collections.Generic;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.Exceptions;
using Bentley.ECSystem.Session;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.Logging;
using Bentley.ECObjects.Schema;
using Bentley.Collections;
using System.Globalization;

namespace DMSServerExtension
    {
    public partial class DMSRepositoryProvider : PWRepositoryProvider
        {

	   /// <summary>
	   /// Static, so one value is shared by every provider instance; the one-argument
	   /// CreateDMSSession passes it on to choose thread-tracking or per-session DMS sessions.
	   /// </summary>
	   static bool m_bUseThreadSession = false;

	   List<RepositoryIdentifier> m_repositoryList;
	   bool m_repositoryListLoaded = false;
	   DateTime m_repositoryListRefreshed;
	   ///------------------------------------------------------------------------------------	
	   internal static new Exception CreateClosedRepositoryException (DmsUtility.DMSSession pDMSSession, DMSConnectionException innerException)
		  {
		  // A null session yields a returned, not thrown, ArgumentNullException, so callers throw
		  // whatever comes back in either case.
		  if (null == pDMSSession)
			 return new ArgumentNullException ("pDMSSession");
		  // Evicts the connection from the base provider's cache before the exception is built, so
		  // the closed connection is no longer held there.
		  PWRepositoryProvider.RemoveCachedConnection (pDMSSession.Connection);
		  return new ClosedRepositoryException (pDMSSession.Connection.Session, 
			 pDMSSession.Connection.RepositoryIdentifier, pDMSSession.Connection.ConnectionInfo, innerException);
		  }

	   ///------------------------------------------------------------------------------------	
	   protected override void OnUnInitialize ()
		  {
		  // The native API is uninitialized before its logging, and the base provider's cleanup
		  // runs last.
		  Module1.aaApi_Uninitialize ();
		  Module1.aaApi_UninitializeLogging ();
		  base.OnUnInitialize ();
		  }

	   ///------------------------------------------------------------------------------------	
	   protected override void OnConnectionOpened (Bentley.ECSystem.Session.ECSession session, RepositoryConnection connection)
		  {
		  if (null == session)
			 throw ThrowingPolicy.Apply (new ArgumentNullException ("session"));
		  if (null == connection)
			 throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

		  // The DMS session must point at this connection before the base handler runs, so later
		  // lookups through GetDMSSession see the opened connection.
		  GetDMSSession(connection, false).Connection = connection;
		  base.OnConnectionOpened (session, connection);
		  }

	   /// <summary>
	   /// returns a dmsSession
	   /// ! automatically uses thread-tracking or standart session-specific DMSSession !
	   /// </summary>
	   DmsUtility.DMSSession CreateDMSSession (string sessionID)
		  {
		  // Delegates to the two-argument overload with the shared static flag, so callers never
		  // pick the session mode themselves.
		  return CreateDMSSession (sessionID, m_bUseThreadSession);
		  }
	   ///------------------------------------------------------------------------------------	
	   private string GetRepositoryImage()
		  {
		  return String.Concat ("pwicon://", "OpenConnection");
		  }

	   #region Provider level functionality
	   #region ConnectionList

	   static DMSRepositoryProvider()
		  {
		  }
	   ///------------------------------------------------------------------------------------
	   public DMSRepositoryProvider()
		  {
		  m_repositoryList = new List<RepositoryIdentifier>();
		  m_repositoryListLoaded = false;
		  }

	   ///------------------------------------------------------------------------------------
	   public override void Close (RepositoryConnection connection, IExtendedParameters contextData)
		  {
		  // Closing only forwards to OnConnectionClosed; contextData is not consulted.
		  this.OnConnectionClosed (connection);
		  }

	   ///------------------------------------------------------------------------------------
	   public override ConnectionFormatInfo GetConnectionFormat(Bentley.ECSystem.Session.ECSession session, bool includeValues, IExtendedParameters contextData)
		  {
		  CultureInfo ci = (session != null) ? session.UICulture : CultureInfo.CurrentUICulture;
			   ConnectionFormatInfo retInfo = new ConnectionFormatInfo();

		  // Always exactly four fields, in order: username, password, isadmin, imsUserId.
		  retInfo.Fields = new ConnectionFormatFieldInfo[4];
		  retInfo.Fields[0] = new ConnectionFormatFieldInfo();
		  retInfo.Fields[0].DisplayName = LocalizedStrings.CredentialField_UserName;
		  retInfo.Fields[0].ID = "username";
		  retInfo.Fields[0].IsCredential = true;
		  retInfo.Fields[0].IsRequired = true ;
		  retInfo.Fields[1] = new ConnectionFormatFieldInfo();
		  retInfo.Fields[1].DisplayName = LocalizedStrings.CredentialField_Password;
		  retInfo.Fields[1].ID = "password";
		  retInfo.Fields[1].IsCredential = true;
		  // Masked so the password is hidden when entered; it is both a credential and required.
		  retInfo.Fields[1].Masked = true;
		  retInfo.Fields[1].IsRequired = true ;
		  retInfo.Fields[2] = new ConnectionFormatFieldInfo();
		  retInfo.Fields[2].DisplayName = LocalizedStrings.CredentialField_Admin;
		  retInfo.Fields[2].ID = "isadmin";
		  retInfo.Fields[2].IsAdvanced = true;
		  // Stored values come from bool.ToString(), i.e. "False" and "True", while the user sees
		  // the localized No and Yes at the same indexes; custom values are refused.
		  retInfo.Fields[2].Values = new string[] { false.ToString(), true.ToString() };
		  retInfo.Fields[2].DisplayValues = new string[] { LocalizedStrings.No, LocalizedStrings.Yes };
		  retInfo.Fields[2].AllowCustomValue = false;
		  retInfo.Fields[3] = new ConnectionFormatFieldInfo();
		  retInfo.Fields[3].DisplayName = LocalizedStrings.CredentialField_ImsUserId;
		  retInfo.Fields[3].ID = "imsUserId";
		  retInfo.Fields[3].IsCredential = true;
		  // The IMS user id is a credential but optional, unlike user name and password.
		  retInfo.Fields[3].IsRequired = false;

		  return retInfo;
		  }


	   ///------------------------------------------------------------------------------------
	   public override RepositoryIdentifier GetIdentifier (ECSession session, string location, IExtendedParameters contextData)
		  {
		  // A null list of known repositories makes the lookup return null instead of throwing.
		  ICollection<RepositoryIdentifier> repositories = GetKnownRepositories (session, contextData);
		  if (null == repositories)
		     return (null);
		  foreach (RepositoryIdentifier repository in repositories)
		     {
		     // Comparison is case-insensitive through invariant lower-casing, so "Server:DS"
		     // matches "server:ds"; the first match wins, and a null location throws
		     // NullReferenceException here once any repository exists.
		     if (repository.Location.ToLower (CultureInfo.InvariantCulture) == location.ToLower (CultureInfo.InvariantCulture))
			return (repository);
		     }
		  // No repository with that location gives null.
		  return (null);
		     }
	   #endregion ConnectionList
	   #endregion Provider level functionality
	   }

	}
