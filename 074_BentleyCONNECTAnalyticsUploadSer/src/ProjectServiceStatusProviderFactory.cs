/*
 * Creates per-product cloud clients from one configured service and a shared token provider
 * factory. CreateProvider returns status providers, and CreateSink returns payload sinks in the
 * same way PayloadSinkFactory does. Arguments are checked at construction, so the create methods
 * only fail later if the service's Authentication is null.
 */
using System;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    internal class ProjectServiceStatusProviderFactory : IProjectServiceStatusProviderFactory
        {
        private readonly ConfiguredUploadService m_service;

        private readonly ISecurityTokenProviderFactory m_securityTokenProviderFactory;

        public ProjectServiceStatusProviderFactory(ConfiguredUploadService service, ISecurityTokenProviderFactory securityTokenProviderFactory)
            {
            if (null == service)
                {
                throw new ArgumentNullException("service");
                }

            if (securityTokenProviderFactory == null)
                {
                throw new ArgumentNullException("securityTokenProviderFactory");
                }

            m_service = service;
            m_securityTokenProviderFactory = securityTokenProviderFactory;
            }

        /// <summary>
        /// Builds a PayloadSink exactly as PayloadSinkFactory.CreateSink does.
        /// </summary>
        public IPayloadSink CreateSink(int productId)
            {
            return new PayloadSink(m_service.Uri, m_service.Authentication, m_securityTokenProviderFactory, productId);
            }

        public IProjectServiceStatusProvider CreateProvider(int productId)
            {
            // Each call builds a new provider and UploadClient. The caller owns it and disposes
            // it, as ScheduledPluginTaskExecutionJob does with using.
            return new ProjectServiceStatusProvider(m_service.Uri, m_service.Authentication, m_securityTokenProviderFactory, productId);
            }


        }
    }
