using System;
using System.Runtime.CompilerServices;

namespace Bentley.ProjectWise.ConnectIntegration
{
    partial class DatasourceModel : IDatasource
    {
        private nint m_handle;
        /// <summary>
        /// Datasource handle.
        /// </summary>
        /// <remarks>
        /// First parameter for aaApi functions.
        /// </remarks>
        public virtual IntPtr Handle
        {
            get { return this.m_handle; }
        }

        /// <summary>
        /// Datasource host/server name.
        /// </summary>
        public virtual string ServerName
        {
            get {
                string fullname = this.FullName;
                return fullname.Substring(0, fullname.IndexOf(':'));
            }
        }

        /// <summary>
        /// Datasource instance name.
        /// </summary>
        public virtual string Name
        {
            get {
                string fullname = this.FullName;
                return fullname.Substring(fullname.IndexOf(':') + 1);
            }
        }
    }
}
