using System;
using System.Globalization;
using System.IdentityModel.Tokens;
using System.Net.Http;
using System.Runtime.InteropServices;
using Bentley.Cloud.ThickClient.Util;
namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>The delegate to do OIDC authentication.</para>
    /// </summary>
    /// <param name="relyingParty">Relying party.</param>
    /// <returns>Retrieves Security Token</returns>
    public delegate SecurityToken RequestTokenDelegate(string relyingParty);

    /// <summary>
    ///     <para>Provides the access to the cloud services.</para>
    ///     <see cref="ICloudServiceConnector"/>
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICloudServiceConnector : IDisposable
    {
        /// <summary>
        /// <para>Gets the user agent. Includes the product name, versions of OS, Browser and component, and the clientid and authority being used when making HTTP requests. This will be and can be set only during construction/initialize time of thick client applications.</para>
        /// </summary>
        ClientUserAgent UserAgent { get; }

        /// <summary>
        /// <para>Gets the UI culture to be used to get the localized string from the service.</para>
        /// </summary>
        CultureInfo UICulture { get; }

        /// <summary>
        /// <para>Send notification to registered event handlers.</para>
        /// </summary>
        /// <param name="title">Title of the notification</param>
        /// <param name="message">Notification message</param>
        void SendNotificationMessage(string title, string message);

        /// <summary>
        /// <para>Register this event handler to get notified about the results.</para>
        /// </summary>
        event EventHandler<CloudNotificationEventArgs> CloudNotificationEvent;

        /// <summary>
        /// <para>Gets the http client.</para>
        /// </summary>
        /// <returns>HTTP Client</returns>
        HttpClient GetClient();

        /// <summary>
        /// <para>Gets the http client.</para>
        /// </summary>
        /// <param name="relyingParty">Relying party</param>
        /// <returns>HTTP Client</returns>
        HttpClient GetClient(string relyingParty);

        /// <summary>
        ///    <para>Gets the http client.</para>
        /// </summary>
        /// <param name="token">SecurityToken</param>
        /// <returns>HTTP Client</returns>
        HttpClient GetClient(SecurityToken token);

        /// <summary>
        /// <para>Gets the alternate relying party token from bootstrap token for invoking other services.</para>
        /// </summary>
        /// <param name="bootstrapToken">Bootstrap Token</param>
        /// <param name="relyingPartyUrl">Relying party url</param> 
        /// <returns>Security token</returns>
        SecurityToken GetAlternateRelyingPartyToken(SecurityToken bootstrapToken, string relyingPartyUrl);

        /// <param name="url">URL of the service</param>
        /// <returns>The relying party for the given service url</returns>
        string ICloudServiceConnectorGetServiceRelyingPartyFromUrl(string url);
    }
}
