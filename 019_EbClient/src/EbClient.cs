using System;
using System.Net.Http;
using WSGSharp;
using System.Threading.Tasks;
using Eb.Client.AccessHelpers;

namespace Eb.Client
    {
    /// <summary>
    /// Sample implementation of a WSGClient, integrating sub-properties
    /// to access each class.
    /// </summary>
    public class EbClient
        {
        private readonly WSGClient m_wsgClient;
        private BasketFolderAccessHelper m_basketFolderAccessHelper;
        private ContractItemAccessHelper m_contractItemAccessHelper;
        private DocumentAccessHelper m_documentAccessHelper;
        private LocationAccessHelper m_locationAccessHelper;
        private eBProjectAccessHelper m_projectAccessHelper;
        private TagAccessHelper m_tagAccessHelper;

        /// <summary>
        /// Construct the wsgClient with the given httpClient
        /// </summary>
        /// <param name="httpClient">The HttpClient that is used for all interaction with the WSG service.</param>
        public EbClient (HttpClient httpClient)
            {
            m_wsgClient = new WSGClient(httpClient, "v2.5", "Bentley.eB--eb-app01.example,Sample_eB", "eB", false);
            }

        /// <summary>
        /// Construct the wsgClient with the given httpClient
        /// </summary>
        /// <param name="httpClient">The HttpClient that is used for all interaction with the WSG service.</param>
        /// <param name="repository">The repository that is accessed</param>
        public EbClient (HttpClient httpClient, string repository)
            {
            m_wsgClient = new WSGClient(httpClient, "v2.5", repository, "eB", false);
            }

        /// <summary>
        /// Checks whether the current WSG node can access the given repository.
        /// </summary>
        /// <returns>
        /// True if the repository can be accessed.
        /// </returns>
        public async Task<bool> CanAccessAsync ()
            {
            return await m_wsgClient.CanAccessRepositoryAsync(null).ConfigureAwait(false);
            }

        /// <summary>
        /// Construct and/or return queries to all class(es) in the given schema.
        /// </summary>
        public BasketFolderAccessHelper BasketFolders
            {
            get { return m_basketFolderAccessHelper ?? (m_basketFolderAccessHelper = new BasketFolderAccessHelper(m_wsgClient)); }
            }

        /// <summary>
        /// Construct and/or return queries to all class(es) in the given schema.
        /// </summary>
        public ContractItemAccessHelper ContractItems
            {
            get { return m_contractItemAccessHelper ?? (m_contractItemAccessHelper = new ContractItemAccessHelper(m_wsgClient)); }
            }

        /// <summary>
        /// Construct and/or return queries to all class(es) in the given schema.
        /// </summary>
        public DocumentAccessHelper Documents
            {
            get { return m_documentAccessHelper ?? (m_documentAccessHelper = new DocumentAccessHelper(m_wsgClient)); }
            }

        /// <summary>
        /// Construct and/or return queries to all class(es) in the given schema.
        /// </summary>
        public LocationAccessHelper Locations
            {
            get { return m_locationAccessHelper ?? (m_locationAccessHelper = new LocationAccessHelper(m_wsgClient)); }
            }

        /// <summary>
        /// Construct and/or return queries to all class(es) in the given schema.
        /// </summary>
        public eBProjectAccessHelper eBProjects
            {
            get { return m_projectAccessHelper ?? (m_projectAccessHelper = new eBProjectAccessHelper(m_wsgClient)); }
            }

        /// <summary>
        /// Construct and/or return queries to all class(es) in the given schema.
        /// </summary>
        public TagAccessHelper Tags
            {
            get { return m_tagAccessHelper ?? (m_tagAccessHelper = new TagAccessHelper(m_wsgClient)); }
            }
        }
    }
