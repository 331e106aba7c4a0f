using System;

namespace Bentley.ProjectWise.ConnectIntegration
{
    partial class DatasourceModel
    {
        private string m_fullName;

        /// <summary>
        /// Construct the model of a datasource from its handle and full name ("server:name").
        /// </summary>
        public DatasourceModel(IntPtr handle, string fullName)
        {
            this.m_handle = handle;
            this.m_fullName = fullName;
        }

        /// <summary>
        /// Datasource full name: "server:name".
        /// </summary>
        public virtual string FullName
        {
            get { return this.m_fullName; }
        }
    }
}
