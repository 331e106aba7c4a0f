using System.Runtime.Serialization;

using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
	{
    /// <summary>
    /// An operation that creates a new version of a document instance
    /// </summary>
    [DataContract]
    public class NewVersionOperation : PersistenceOperation
        {
        string m_label;

        /// <summary>
        /// Gets or sets a version label that will be applied to the new version
        /// </summary>
        [DataMember]
        public string Label
            {
            get { return m_label; }
            set { m_label = value; }
            }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="label">A label to pplied to the new version</param>
        public NewVersionOperation(string label)
            {
            m_label = label;
            }

        /// <summary>
        /// Constructor
        /// </summary>
        public NewVersionOperation()
            {
            }

        }
    
	}
