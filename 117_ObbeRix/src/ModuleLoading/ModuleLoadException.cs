/*
 * Two serializable exception types report a module that failed to load. The derived type also
 * carries a second exception raised while the first was being handled, and keeps it through
 * serialization under the key "NestedException". Its ToString lays out the primary and nested
 * exceptions in labelled blocks.
 */
using System;
using System.Runtime.Serialization;

namespace ModuleLoading
{
	[Serializable()]
	class ModuleLoadException : Exception 
	{ 
        public const string Nested = 
            "A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n";

        /// <summary>
        /// Deserialization constructor. It is protected, so only the serialization runtime and
        /// derived types call it.
        /// </summary>
        protected ModuleLoadException(
            SerializationInfo info, StreamingContext context) 
            : base(info, context) 
        { 
        }

        public ModuleLoadException(
           string message, Exception innerException) : base(message, innerException) 
        {        
        }

        public ModuleLoadException(string message) : base(message) 
        {        
        }
    }

    [Serializable()]
    class ModuleLoadExceptionHandlerException : ModuleLoadException
    {        
        /// <summary>
        /// Holds the second failure. It is kept apart from InnerException, which holds the primary
        /// one.
        /// </summary>
        Exception       nestedException;

        protected ModuleLoadExceptionHandlerException(
            SerializationInfo info, StreamingContext context) : base(info, context) 
        {
            // The key must match the one GetObjectData writes, or reading the value back fails.
            NestedException = (Exception)info.GetValue("NestedException", typeof(Exception));
        }

        /// <summary>
        /// Placeholders: {0} is the runtime type, {1} the message, {2} the inner (primary)
        /// exception text and {3} the nested exception text.
        /// </summary>
        const string    formatString =
   "\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n" +
   "\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n";

        /// <summary>
        /// Defines constructor for exception handler errors.
        /// </summary>
        /// <param name="message"></param>
        /// <param name="innerException"></param>
        /// <param name="nestedException"></param>
        public ModuleLoadExceptionHandlerException(
               string message, Exception innerException, Exception nestedException) : base(message, innerException) 
        {           
            NestedException = nestedException;
        }

        /// <summary>
        /// Get/Sets nested exception.
        /// </summary>
        public Exception NestedException
        {
            get { return nestedException; }
            set { nestedException = value;}
        }

        /// <summary>
        /// Only the four values in formatParams are formatted, so this exception's own stack trace
        /// is not part of the result.
        /// </summary>
        public override string ToString() 
        {
            string          strInner;
            string          strNested;

            // A missing inner or nested exception becomes an empty string, so its marker lines
            // still appear with nothing between them.
            if (null != InnerException)
                strInner = InnerException.ToString();
            else
                strInner = string.Empty;

            if (null != NestedException)
                strNested = nestedException.ToString();
            else
                strNested = string.Empty;

            // Example: message "load failed", no inner exception and one nested exception give the
            // type and message line, an empty primary block, then the nested exception text
            // between its markers.
            object[]  formatParams = 
            new object[4] {this.GetType(), this.Message == null? 
                string.Empty: this.Message, strInner == null? 
                    string.Empty: strInner, strNested == null? 
                    string.Empty: strNested};

            return string.Format(formatString, formatParams);
        }
        
        [System.Security.SecurityCritical]
        public override void GetObjectData(
        SerializationInfo info, StreamingContext context) 
        {
         // The base call must come first so the standard exception fields are written before the
         // nested exception is added.
         base.GetObjectData(info, context);
         info.AddValue("NestedException", nestedException, typeof(Exception));
        }
    }
}
