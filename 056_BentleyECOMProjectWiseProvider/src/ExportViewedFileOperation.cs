using Bentley.ECObjects.Instance;
using System.Runtime.Serialization;
using Bentley.ECSystem;

using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
	{
    /// <summary>
    /// An operation that exports the viewed file of a document instance to a directory
    /// </summary>
    [DataContract]
    public class ExportViewedFileOperation : ExportBackingFileOperation
        {        
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="exportPath">A path of a directory to download the file to</param>
        public ExportViewedFileOperation(string exportPath) : base(exportPath) { }
        }
	}
