/*
 * Uploads batches of items for one product to the cloud service as a blob. The constructor asks
 * the factory for a token provider using the service's authentication settings and builds an
 * UploadClient with it. PushItems asks the client to run a blob upload. Inside the callback, the
 * client supplies an upload URI, the caller's factory packs the items into a container, and
 * BlockBlobUploadHelper writes it.
 */
using System;

using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

using System.Linq;
using System.Collections.Generic;
using System.Reflection;

using System.Runtime.Serialization.Json;
using System.IO;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    internal class PayloadSink : IPayloadSink
        {
        private UploadClient.UploadClient m_cloudClient;
        private readonly int m_productId;

        public PayloadSink(Uri serviceUri, ServiceAuthentication authentication, ISecurityTokenProviderFactory tokenProviderFactory, int productId)
            {
            // Checked before the factory call, which reads authentication's Uri, Account and
            // Token.
            if (null == authentication)
                {
                throw new ArgumentNullException("authentication");
                }

            m_productId = productId;
            var securityTokenProvider = tokenProviderFactory.GetSecurityTokenProvider(authentication.Uri, authentication.Account, authentication.Token);
            m_cloudClient = new UploadClient.UploadClient(serviceUri, securityTokenProvider, containerId: null);
            }

        public void PushItems(IList<IUploadItem> contents, Func<IList<IUploadItem>, IUploadContainer> containerFactory)
            {
            // Sums the per-item counts, so one item that stands for several records counts as
            // several. The total is only used in log lines.
            var contentsCount = contents.Sum(i => i.GetCount());
            this.GetLogger(MethodInfo.GetCurrentMethod()).debug($"Pushing stream of {contentsCount} item(s) to cloud");

            m_cloudClient.ExecuteBlobUpload(m_productId, uploadUri =>
            {
                this.GetLogger(MethodInfo.GetCurrentMethod()).trace("Uploading");
                // The container is built inside the callback, so it is only made once the upload
                // URI is known.
                BlockBlobUploadHelper.UploadContent(uploadUri, containerFactory(contents));
                this.GetLogger(MethodInfo.GetCurrentMethod()).trace("content is put, pending commit");
            });

            this.GetLogger(MethodInfo.GetCurrentMethod()).debug($"Stream of {contentsCount} item(s) pushed to cloud");
            }

        #region Implementation of IDisposable

        public void Dispose()
            {
            // Disposal only drops the client reference; the client itself is not disposed here.
            m_cloudClient = null;
            }

        #endregion
        }
    }
