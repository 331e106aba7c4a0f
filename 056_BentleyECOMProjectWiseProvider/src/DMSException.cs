using System;
using System.Runtime.Serialization;
using Bentley.ECSystem;
using Bentley.ECSystem.Session;
using Bentley.Exceptions;
using Bentley.ECOM.ProjectWiseProvider.Resources;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// Base class for all DMS exceptions
    /// </summary>
    [Serializable]
    public class DMSException : EnvironmentalException
		{
		/// <summary>
		/// Create a new DMS exception
		/// </summary>
		public DMSException() :
            this(null, 0, null) 
            {}

        /// <summary>
        /// Create a new DMS exception
        /// </summary>
        /// <param name="message"></param>
        public DMSException(string message) :
            this(message, 0, null) 
            {}

        /// <summary>
        /// Create a new DMS exception
        /// </summary>
        /// <param name="message"></param>
        /// <param name="innerException"></param>        
        public DMSException(string message, Exception innerException) :
            this(message, 0, null, innerException)
            {}

        /// <summary>
        /// Create a new DMS exception
        /// </summary>
        /// <param name="message"></param>
        /// <param name="dmsErrorId"></param>
        /// <param name="additionalText"></param>
        public DMSException(string message, int dmsErrorId, string additionalText) :
            this(message, dmsErrorId, additionalText, null)
			{}

        /// <summary>
        /// Create a DMS exception
        /// </summary>
        /// <param name="message"></param>
        /// <param name="dmsErrorId"></param>
        /// <param name="additionalText"></param>
        /// <param name="innerException"></param>
        DMSException(string message, int dmsErrorId, string additionalText, Exception innerException) :
            base(message, innerException)
            {
            m_errorId = dmsErrorId;
            m_additionalText = additionalText;
            }

        /// <summary>
        /// Create a new DMS exception
        /// </summary>
        /// <param name="serializationInfo"></param>
        /// <param name="streamingContext"></param>
        protected DMSException(SerializationInfo serializationInfo, StreamingContext streamingContext) :
            base(serializationInfo, streamingContext) 
            {}

        /// <summary>
        /// Serializes the exception into a System.Runtime.Serialization.SerializationInfo.
        /// </summary>
        /// <param name="info">The System.Runtime.Serialization.SerializationInfo that holds the serialized object data about the exception that is being thrown.</param>
        /// <param name="context">The contextual information about the source or destination.</param>
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
            {
            base.GetObjectData(info, context);
            }

        /// <summary>
        /// Gets a DMS error identifier
        /// </summary>
        public int ErrorID
            {
            get { return m_errorId; }
            }

		int		m_errorId;
        string m_additionalText;
        }

    /// <summary>
    /// An exception that is thrown when connection was lost while a trying to execute a command.
    /// </summary>
    [Serializable]
    public class DMSConnectionException : DMSException
        {
        /// <summary>
        /// Create a new DMS connection exception
        /// </summary>
		public DMSConnectionException()
			{}

        /// <summary>
        /// Create a new DMS connection exception
        /// </summary>
        /// <param name="message"></param>
        /// <param name="dmsErrorId"></param>
        public DMSConnectionException(string message, int dmsErrorId) :
            base(message, dmsErrorId, null)
            {}

        /// <summary>
        /// Create a new DMS connection exception
        /// </summary>
        /// <param name="message"></param>
        public DMSConnectionException(string message) :
            this(message, 0)
            { }

        /// <summary>
        /// Create a new DMS connection exception
        /// </summary>
        /// <param name="message"></param>
        /// <param name="inner"></param>
        public DMSConnectionException(string message, Exception inner) : base(message, inner) { }

        /// <summary>
        /// Create a new DMS connection exception
        /// </summary>
        /// <param name="serializationInfo"></param>
        /// <param name="streamingContext"></param>
        protected DMSConnectionException(SerializationInfo serializationInfo, StreamingContext streamingContext)
			: base(serializationInfo, streamingContext)
			{}
		}
    }
