using System;
using System.Globalization;
using System.Runtime.Serialization;

namespace Bentley.Deliverables.Common.Exceptions
{

    public enum ExceptionType
    {
        Unknown,
        NotAllowedToDownloadFile,
        NotAllowedToCheckIn,
        NotAllowedToCheckOut,
        NotAllowedToUndoCheckout,
        NotAllowedToCreateFolder,
        NotAllowedToRenameFolder,
        NotAllowedToCreateDocument,
        NotAllowedToRenameDocument,
        NotAllowedToCopyDocument,
        NotAllowedToMoveDocument,
        NotAllowedToDeleteDocument,
        NotAllowedToUndeleteDocument,
        NotAllowedToUpdateDocumentAttributes,
        OutOfMaximunSessionLimit,
        MultipleUserOnSameSession,
        ConsolidatorSettingChanged,
        ResponseUnlocked,
        LockReleased,
        NotAllowedToCreateReview,
        ProjectWise, // a DMS error (the name 007 reads; H19)
    }

    [Serializable]
    public class ManagedPwException : ForDisplayException
    {
        public int Id { get; }
        public ExceptionType ExeptionType { get; }

        /// <summary>
        /// Create managed pw exception.
        /// </summary>
        /// <param name="message">Exception message.</param>
        /// <param name="details">Additional details to log, not displayed in message box.</param>
        /// <param name="id"> Unique id of this certain type of exception</param>
        /// <param name="type"> Type of exception </param>
        public ManagedPwException(string message, string details, int id, ExceptionType type) : base(message, details, null)
        {
            Id = id;
            ExeptionType = type;
        }

        public ManagedPwException()
        {
            Id = -1;
            ExeptionType = ExceptionType.Unknown;
        }

        /// <summary>
        /// Create managed pw exception.
        /// </summary>
        /// <param name="message">Exception message.</param>
        public ManagedPwException(string message) : base(message)
        {
            Id = -1;
            ExeptionType = ExceptionType.Unknown;
        }

        /// <summary>
        /// Create managed pw exception.
        /// </summary>
        /// <param name="message">Exception message.</param>
        /// <param name="innerEx"> Inner exception </param>
        public ManagedPwException(string message, Exception innerEx) : base(message, innerEx)
        {
            Id = -1;
            ExeptionType = ExceptionType.Unknown;
        }

        #region Must Implement Methods.
        /// <summary>
        /// This constructor is needed for serialization.
        /// </summary>
        protected ManagedPwException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            if (info == null)
            {
                throw new ArgumentNullException(nameof(info));
            }

            this.Id = info.GetInt32("Id");
            if (Enum.TryParse(info.GetString("ExceptionType"), out ExceptionType type))
            {
                this.ExeptionType = type;
            }
            else
            {
                this.ExeptionType = ExceptionType.Unknown;
            }
        }

        /// <summary>
        /// This method is called when this object is serialized.  Custom serialization is stored
        /// in the object's state, identified by the SerializationInfo object.
        /// </summary>
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            if (info == null)
            {
                throw new ArgumentNullException(nameof(info));
            }

            info.AddValue("Id", this.Id);
            info.AddValue("ExceptionType", ExeptionType.ToString());
        }

        public override string ToString()
        {
            return $"ManagedPwException{{Id: {Id.ToString(CultureInfo.InvariantCulture)}, ExceptionType: {ExeptionType.ToString()}, Details: {(this.Details ?? "null")}, Inner Exception: {base.InnerException?.ToString() ?? "null"}, Base: {base.ToString()}}}";
        }
        #endregion
    }
}
