using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;

using Bentley.Connect.Client.API;
using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.API.V1.Interface;

using Microsoft.Win32;
using Microsoft.WindowsAzure.Storage;

using ProjectWise.Deliverables.Management.Client.Managed.Properties;

using WSGSharp;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	/// <summary>
	/// Wraps the Connect client and makes the basic connection functions available
	/// </summary>
	class Connection : IUrlProvider, IConnectClientEvents
	{
		const string LOCAL_URL_SERVER = null;
		const string LOCAL_URL_PORTAL = null;

		string m_btsUrl;

		[SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope", Justification = "It is owned by this Connection class")]
		readonly ConnectClientAPI m_connectClient;
		string m_tokenString;
		DateTime m_tokenExpirationDate;

		/// <summary>
		/// Some configurations are not setup to allow HTTPS connections on the server side, 
		/// and fail certificate validation on the client side if ssl is used anyways.
		/// Deployments using this connector binary need the ability to in those cases skip ssl validation.
		/// This is optionally configurable through a registry setting in the connector's registry branch.
		/// Values can be either string or DWORD.  Values in ("0", "false") cause SSL validation, all other 
		/// values are read as not preventing SSL validation.
		/// This setting is default: NoAssetWiseSSL="0".
		/// </summary>
		static bool? s_isSslValidationEnabled;

		static bool IsSslValidationEnabled
		{
			get
			{
				if (!s_isSslValidationEnabled.HasValue)
				{
					// Not read from registry yet for this session
					s_isSslValidationEnabled = !ReadSkipSslFromRegistry();
				}

				return s_isSslValidationEnabled.Value;
			}
		}

		/// <summary>
		/// Some configurations are not setup to allow HTTPS connections on the server side, 
		/// and fail certificate validation on the client side if ssl is used anyways.
		/// Deployments using this connector binary need the ability to in those cases skip ssl validation.
		/// This is optionally configurable through a registry setting in the connector's registry branch.
		/// Values can be either string or DWORD.  Values in ("0", "false") cause SSL validation, all other 
		/// values are read as not preventing SSL validation.
		/// This setting is default: NoAssetWiseSSL="0".
		/// </summary>
		/// <returns>True if the certificate validation for SSL is to be skipped.</returns>
		static bool ReadSkipSslFromRegistry()
		{
			object skipSslValue = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\Bentley\\ProjectWise Deliverables Management connector for ProjectWise", "NoAssetWiseSSL", "0");

			if (null == skipSslValue)
			{
				return false;
			}

			var sValue = skipSslValue.ToString();
			if (string.IsNullOrWhiteSpace(sValue))
			{
				return false;
			}

			bool boolValue;
			if (bool.TryParse(sValue, out boolValue))
			{
				return boolValue;
			}

			// If we read bool or int we need anything non-zero to prevent SSL checking
			int intValue;
			return !(int.TryParse(sValue, out intValue) && (0 == intValue));
		}

		static bool SkipSslCertificateValidation(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
		{
			// Always trust the assetwise server
			return true;
		}

		/// <summary>
		/// Constructor.
		/// This connection wrapper will only talk to an asset wise server.
		/// </summary>
		public Connection()
		{
			// Ensure the latest TLS protocol to be enabled, additive to the system-preferred options.
			ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;

			if (!IsSslValidationEnabled)
			{
				// Not using SSL certificate validation
				ServicePointManager.ServerCertificateValidationCallback = SkipSslCertificateValidation;
			}

			// Setup connect client
			m_connectClient = new ConnectClientAPI();
			AppDomain.CurrentDomain.DomainUnload += (o, i) => m_connectClient.Dispose();
			CacheUrs();

			// This allows us to generate a token in advance and cache it,
			//  so that we do not have to generate it every time
			Token.TokenDelegate = GetTokenString;

			CloudStorageAccount.UseV1MD5 = false;

			m_connectClient.AddClientEventListener(this);
		}

		private void CacheUrs()
		{
			PortalUri = m_connectClient.GetBuddiUrl(@"BTSPortal.URL");
			if (PortalUri == null)
			{
				throw new Exception(Resources.Connection_CacheUrs_Failed_to_get_portal_url);
			}

			m_btsUrl = m_connectClient.GetBuddiUrl(@"BTSSvc.URL");
			if (m_btsUrl == null)
			{
				throw new Exception(Resources.Connection_CacheUrs_Failed_to_get_server_url);
			}
		}

		public string BtsUrl { get { return m_btsUrl; } }

		/// <summary>
		/// Make an auth token
		/// </summary>
		/// <param name="includePrefix">whether or not to include the prefix for the token - used in TokenPackage</param>
		/// <returns>An auth token</returns>
		private string GetTokenString(bool includePrefix = true)
		{
			var stringBuilder = new StringBuilder(includePrefix ? "Token " : "");
			stringBuilder.Append((null != m_tokenString && m_tokenExpirationDate > DateTime.UtcNow) ? m_tokenString : m_tokenString = DeserializeToken());
			return stringBuilder.ToString();
		}

		/// <summary>
		/// Provides the Connect logged in person's email address
		/// </summary>
		public string LoggedInUserEmail
		{
			get
			{
				try
				{
					return m_connectClient.GetUserInformation().UserEmail.ToLower();
				}
				catch (ConnectClientAPIException ex)
				{
					if (ex.Code == 10002)// ConnectClientErrorCodes.ClientNotLoggedIn
					{
						throw new Exception(Resources.Connection_Client_Not_LoggedIn, ex);
					}
					throw;
				}
			}
		}

		/// <summary>
		/// Whether the Connect client is currently logged in
		/// </summary>
		public bool IsLoggedIn
		{
			get { return m_connectClient.IsLoggedIn(); }
		}

		string DeserializeToken()
		{
			string serializedToken;
			try
			{
				serializedToken = m_connectClient.GetSerializedDelegateSecurityToken(m_btsUrl);
			}
			catch (ConnectClientAPIException ex)
			{
				if (ex.Code == 10002) // ConnectClientErrorCodes.ClientNotLoggedIn
				{
					throw new Exception(Resources.Connection_Client_Not_LoggedIn, ex);
				}
				throw;
			}

			var securityToken = Token.DeserializeSamlToken(Encoding.UTF8.GetString(Convert.FromBase64String(serializedToken)));

			m_tokenExpirationDate = securityToken.ValidTo.ToUniversalTime() - TimeSpan.FromMinutes(5);
			return serializedToken;
		}

		public void UserLoggedInEvent()
		{
			// Refresh URLs from connect
			CacheUrs();

			m_tokenString = DeserializeToken();
			Login eventHandler = OnLogin;
			if (null != eventHandler)
			{
				// notify modules of this login
				eventHandler();
			}
		}

		public void UserLoggedOutEvent()
		{
			m_tokenString = null;
			m_btsUrl = null;
			PortalUri = null;
			Logout eventHandler = OnLogout;
			if (null != eventHandler)
			{
				// notify modules of this logout
				eventHandler();
			}
		}

		internal delegate void Login();
		public event Login OnLogin;
		internal delegate void Logout();
		public event Logout OnLogout;
		public string PortalUri { get; private set; }
	}
}
