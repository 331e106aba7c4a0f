using System.Runtime.Serialization;

using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// An operation clear attribute's code 
    /// </summary>
    [DataContract]
    public class ClearDocumentCode : PersistenceOperation
        {
        /// <summary>
        /// Constructor
        /// </summary>
        public ClearDocumentCode()
            {}
        }
    }
