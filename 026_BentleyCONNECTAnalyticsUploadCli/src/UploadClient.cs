namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Globalization;
    using System.Net;
    using System.Reflection;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Client of the analytics cloud service: blob uploads of a product's data and the on/off status of projects.
    /// </summary>
    public class UploadClient
    {
        private readonly Uri m_serviceUri;
        private readonly string m_containerId;
        private readonly ServiceChannel m_channel;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="serviceUri">Address of the cloud service.</param>
        /// <param name="tokenProvider">Gives the security tokens for the service.</param>
        /// <param name="containerId">Container that the uploads go to, or null for the service's default.</param>
        public UploadClient(Uri serviceUri, ISecurityTokenProvider tokenProvider, string containerId)
        {
            if (serviceUri == null)
            {
                throw new ArgumentNullException("serviceUri");
            }

            m_serviceUri = serviceUri;
            m_containerId = containerId;
            m_channel = new ServiceChannel(tokenProvider, serviceUri.ToString());
        }

        private Uri MakeUri(string format, params object[] args)
        {
            return new Uri(m_serviceUri, string.Format(CultureInfo.InvariantCulture, format, args));
        }

        /// <summary>
        /// Opens an upload transaction at the service, hands its blob address to upload, then commits it.
        /// </summary>
        public void ExecuteBlobUpload(int productId, Action<Uri> upload)
        {
            var logger = this.GetLogger(MethodBase.GetCurrentMethod());
            string body = JsonConvert.SerializeObject(new { containerId = m_containerId });
            JObject opened = JObject.Parse(m_channel.ExecSync(MakeUri("api/products/{0}/uploads", productId), WebRequestor.RequestMethod.Post, body));
            var transaction = new BlobUploadTransaction(opened["id"].ToString(), new Uri(opened["blobUri"].ToString()));
            logger.debug("Upload transaction {0} opened", transaction.Id);

            upload(transaction.BlobUri);

            m_channel.ExecSync(MakeUri("api/products/{0}/uploads/{1}/commit", productId, Uri.EscapeDataString(transaction.Id)), WebRequestor.RequestMethod.Post, "{}");
            logger.debug("Upload transaction {0} committed", transaction.Id);
        }

        /// <summary>
        /// Returns the status of the project at the service, or null where the service does not serve it.
        /// </summary>
        public ServiceStatus GetProjectServiceStatus(int productId, string projectId)
        {
            Uri uri = MakeUri("api/products/{0}/projects/{1}/status", productId, Uri.EscapeDataString(projectId ?? string.Empty));
            try
            {
                JObject status = JObject.Parse(m_channel.ExecSync(uri, WebRequestor.RequestMethod.Get, null));
                return new ServiceStatus((string)status["spaceId"]);
            }
            catch (WebException e)
            {
                var response = e.Response as HttpWebResponse;
                if (response != null && response.StatusCode == HttpStatusCode.NotFound)
                {
                    return null;
                }

                throw;
            }
        }
    }
}
