using Bentley.ECObjects.Instance;
using System.Runtime.Serialization;

using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
	{
    /// <summary>
    /// An operation that copies out the viewed file of a document instance
    /// </summary>
    [DataContract]
    public class CopyOutViewedFileOperation : RetrieveBackingFileOperation
        {
        /// <summary>
        /// Constructor
        /// </summary>
        public CopyOutViewedFileOperation() :  base () { }
        }
	}
