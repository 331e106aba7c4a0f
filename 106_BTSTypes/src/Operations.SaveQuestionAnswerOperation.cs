using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
	// ReSharper disable once InconsistentNaming
	public partial class Operations : IOperations
	{
		/// <summary>
		/// Class SaveQuestionAnswerOperation.
		/// Represents the "Save Question Answer" operation.
		/// </summary>
		private class SaveQuestionAnswerOperation : IOperationRequest
		{
			/// <summary>
			/// Gets or sets the answer id.
			/// </summary>
			/// <value>The answer id.</value>
			public Guid AnswerId { get; set; }

			/// <summary>
			/// Gets or sets the answer text to be saved.
			/// </summary>
			/// <value>The answer.</value>
			public string Text { get; set; }

			/// <summary>
			/// Gets or sets a value indicating whether the the answer is temporary or not.
			/// </summary>
			/// <value><c>true</c> if the answer is preliminary; otherwise, <c>false</c>.</value>
			public bool IsPreliminary { get; set; }

			/// <summary>
			/// Gets or sets the attachments to add.
			/// </summary>
			/// <value>The attachments to add.</value>
            public ICollection<AttachmentToAdd> AddedAttachments { get; set; }

			/// <summary>
			/// Gets or sets the attachments to remove.
			/// </summary>
			/// <value>The attachments to remove.</value>
            public ICollection<AttachmentToRemove> RemovedAttachments { get; set; }

        	/// <summary>
        	/// Gets or sets the properties to create or update.
        	/// </summary>
        	/// <value>The properties to create or update.</value>
        	public ICollection<Property> PropertiesToCreateOrUpdate { get; set; }

			/// <summary>
			/// Gets or sets the properties to delete.
			/// </summary>
			/// <value>The properties to delete.</value>
			public ICollection<Guid> PropertiesToDelete { get; set; }
		}

        public class AttachmentToAdd
        {
            /// <summary>
            /// Gets or sets the file id to attach to the answer.
            /// </summary>
            /// <value>The file id.</value>
            public Guid FileId { get; set; }
        }

        public class AttachmentToRemove
		{
			/// <summary>
			/// Gets or sets the identifier for an attachment.
			/// </summary>
			/// <value>The identifier for an attachment.</value>
            public Guid IncomingRFIQuestionRecipientAnswerFileId { get; set; }
		}

		public class Property
		{
			/// <summary>
			/// Gets or sets the template id.
			/// </summary>
			/// <value>The template id.</value>
			public Guid TemplateId { get; set; }

			/// <summary>
			/// Gets or sets the value to save for the property.
			/// </summary>
			/// <value>The value to save for the property.</value>
			public string Value { get; set; }
		}
	}
}
