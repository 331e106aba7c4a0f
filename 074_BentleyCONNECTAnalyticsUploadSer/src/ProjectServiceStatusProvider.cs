/*
 * Asks the cloud service whether it is switched on for a given project of one product.
 * Construction mirrors PayloadSink: it gets a token provider from the factory and builds an
 * UploadClient bound to the service URI. GetStatus forwards the call to GetProjectServiceStatus
 * and logs the outcome, tagging both log lines with the caller's context string.
 */
using System;

using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

using System.Reflection;

using System.Runtime.Serialization.Json;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    internal class ProjectServiceStatusProvider : IProjectServiceStatusProvider
        {
        private UploadClient.UploadClient m_cloudClient;
        private readonly int m_productId;

        public ProjectServiceStatusProvider(Uri serviceUri, ServiceAuthentication authentication, ISecurityTokenProviderFactory tokenProviderFactory, int productId)
            {
            if (null == authentication)
                {
                throw new ArgumentNullException("authentication");
                }

            m_productId = productId;
            var securityTokenProvider = tokenProviderFactory.GetSecurityTokenProvider(authentication.Uri, authentication.Account, authentication.Token);
            m_cloudClient = new UploadClient.UploadClient(serviceUri, securityTokenProvider, containerId: null);
            }

        #region Implementation of IDisposable

        public void Dispose()
            {
            // Only drops the client reference, so a later GetStatus call throws
            // NullReferenceException.
            m_cloudClient = null;
            }

        #endregion

        public ServiceStatus GetStatus(string context, string projectId)
            {
            var logger = this.GetLogger(MethodInfo.GetCurrentMethod());

            logger.info("[{0}] Getting service on/off status for project {1}", context, projectId);
            var result = m_cloudClient.GetProjectServiceStatus(m_productId, projectId);
            // Logs On for any non-null result and Off for null. The format arguments place
            // projectId at {1} and the status at {2}.
            logger.info("[{0}] Received service status [{2}] for project {1}", context, projectId, null != result ? "On" : "Off"  );

            // A null result is returned to the caller unchanged.
            return result;
            }
        }
    }
