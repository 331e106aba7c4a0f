// Stand-in for the DMS client's connection to its data source (see DataSource.cs).
using System.Collections.Generic;
using System.IO;
using DmsApi;
using DmsApi.Interfaces;

namespace PwIntegrationProvider
{
    internal class Connection : IConnection
    {
        readonly Provider m_provider;

        public Connection(Provider provider)
        {
            m_provider = provider;
        }

        public bool Login() { return m_provider.Login(null); }
        public bool Logout() { return m_provider.Logout(); }
        public string WorkingFolder { get { return m_provider.WorkingDirectory; } }

        public List<string> OpenedDocuments
        {
            get
            {
                List<string> result = new List<string>();
                foreach (DmsApi.Storage.DmsDocument doc in m_provider.Storage.OpenedDocuments) result.Add(doc.OdmaId);
                return result;
            }
        }

        public bool EnableCaching { get { return m_provider.EnableCaching; } set { m_provider.EnableCaching = value; } }
        public string Datasource { get { return m_provider.Data.Name; } }
        public string User { get { return m_provider.CurrentUserName; } }
        public bool IsLoggedIn { get { return m_provider.IsLoggedIn; } }
        public Folder RootDatasourceFolder { get { return new Folder(m_provider.Data.FolderOdmaid(0), m_provider); } }
        public List<string> Users { get { return new List<string>() { m_provider.CurrentUserName }; } }

        public List<Environment> Environments
        {
            get
            {
                List<Environment> result = new List<Environment>();
                if (m_provider.Data.Exists) result.Add(FolderOperations.DefaultEnvironment);
                return result;
            }
        }

        public List<Workflow> Workflows { get { return new List<Workflow>(); } }
        public string OdmaIdFromPath(string workdirPath) { return m_provider.OdmaIdFromPath(workdirPath); }
        public string PathFromOdmaId(string documentOdmaid) { return m_provider.PathFromOdmaId(documentOdmaid); }
        public void InvalidateCache(string documenOdmaid) { }
    }
}
