using System;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    /// <summary>
    /// The File Bind Infomation from ProjectWise Access Level
    /// </summary>
    public class FileBindingInfo
    {
        public string RepositoryId;
        
        public int VersionNo;

        public Guid FileId;

        /// <summary>
        /// The ProjectWise Id, not the File Id ("Binding Id")
        /// </summary>
        public Guid ProjectWiseId;

        public Guid BindId;
    }
}
