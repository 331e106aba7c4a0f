using System;

namespace DmsApi
{
    /// <summary>
    /// Document opened by the DMS client for the application
    /// </summary>
    public class DocumentOpenedEventArgs : EventArgs
    {
        public string DocumentOdmaid { get; set; }

        public bool IsReadOnly { get; set; }
    }

    /// <summary>
    /// Document of a polling set changed in the DMS
    /// </summary>
    public class DocumentChangedEventArgs : EventArgs
    {
        public string DocumentOdmaid { get; set; }
    }

    /// <summary>
    /// Operation performed by the provider
    /// </summary>
    public class OperationContext : EventArgs
    {
        public string Operation { get; set; }

        public string DocumentOdmaid { get; set; }
    }
}
