using System;
using System.ComponentModel;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// A DMS datasource.
    /// </summary>
    public interface IDatasource
    {
        IntPtr Handle { get; }

        string FullName { get; }

        string ServerName { get; }

        string Name { get; }
    }

    /// <summary>
    /// A DMS work area (rich project) and its CONNECT project association.
    /// </summary>
    public interface IWorkArea : INotifyPropertyChanged
    {
        IDatasource Datasource { get; }

        Guid Guid { get; }

        Guid? ConnectProjectId { get; set; }

        Guid? ConnectProjectId_Committed { get; set; }

        bool IsModified();
    }
}
