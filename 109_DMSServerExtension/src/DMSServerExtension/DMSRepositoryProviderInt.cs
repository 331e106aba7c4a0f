/*
 * Registers the concrete DMS provider as an EC extension and limits connection-state reporting to
 * connections that belong to this plugin.
 */
using System;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.Exceptions;
using Bentley.ECSystem.Session;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.Logging;
using Bentley.Collections;

namespace DMSServerExtension
    {
	/// <summary>
	/// The attribute sits on this subclass, so it, not DMSRepositoryProvider, is the class marked
	/// as the extension.
	/// </summary>
	[ECExtension]
	public class DMSRepositoryProviderInt : DMSRepositoryProvider
	   {
	   #region Provider level functionality
	   #region ConnectionList

	   #region Other ECRepositoryProvider overridden methods

	   ///------------------------------------------------------------------------------------
	   /// <summary>
	   /// Returns the state of the connection; connections of other plugins are reported as undefined.
	   ///</summary>
	   public override ConnectionState GetState (RepositoryConnection connection, IExtendedParameters contextData)
	      {
	      if (connection == null)
		 throw new ArgumentNullException ("connection");

	      // The connection's plugin ID is compared with this provider's own, looked up without a
	      // session; a foreign connection reports Undefined instead of being queried.
	      if (connection.RepositoryIdentifier.ECPluginID != base.GetECPluginIdentifier((ECSession)null).ECPluginID)
		 return (ConnectionState.Undefined);

	      return PWRepositoryProvider.GetConnectionState (connection);
	      }
	   #endregion Other ECRepositoryProvider overridden methods

	   #endregion ConnectionList
	   #endregion Provider level functionality
	   }

    } // DMSServerExtension
