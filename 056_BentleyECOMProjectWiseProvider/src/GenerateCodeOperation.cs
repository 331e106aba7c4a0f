using System.Runtime.Serialization;
using Bentley.ECObjects.Instance;

using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
	{
    /// <summary>
    /// An operation that generates a document code
    /// </summary>
    [DataContract]
    public class GenerateCodeOperation : PersistenceOperation
        {
        /// <summary>
        /// Constructor
        /// </summary>
        public GenerateCodeOperation()
            {
            }

        }
    
	}
