using System;
using System.Collections.Generic;
using System.Linq;
using WSGSharp;



namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Represents a request to save draft.
        /// </summary>
        public partial class SaveDraftRequest : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the items.
            /// </summary>
            /// <value>The items to add.</value>
            public ICollection<DraftItem> Items { get; set; }

            /// <summary>
            /// Gets or sets the items to delete.
            /// </summary>
            /// <value>The items to delete.</value>
            public ICollection<GuidBox> ItemsToDelete { get; set; }

            /// <summary>
            /// Gets or sets the items to update.
            /// </summary>
            /// <value>The items to update.</value>
            public ICollection<DraftItem> ItemsToUpdate { get; set; }

            /// <summary>
            /// Gets or sets the attributes.
            /// </summary>
            /// <value>The attributes to add or update.</value>
            public ICollection<DraftAttribute> Attributes { get; set; }

            /// <summary>
            /// Gets or sets the attributes to delete.
            /// </summary>
            /// <value>The attributes to delete.</value>
            public ICollection<GuidBox> AttributesToDelete { get; set; }

            /// <summary>
            /// Gets or sets the files.
            /// </summary>
            /// <value>The files.</value>
            [RelatedClass("SaveThisDraft_File", "File", Direction.Forward, true, null)]
            public ICollection<File> Files { get; set; }

            /// <summary>
            /// Gets or sets the draft recipients.
            /// </summary>
            /// <value>The draft recipients or users.</value>
            public ICollection<DraftRecipient> Recipients { get; set; }

            /// <summary>
            /// Gets or sets the draft recipients to delete.
            /// </summary>
            /// <value>The draft recipients or users to delete.</value>
            public ICollection<GuidBox> RecipientsToDelete { get; set; }

            /// <summary>
            /// Gets or sets the package id.
            /// </summary>
            /// <value>The package id.</value>
            /// <remarks>
            /// Should be null/empty if the package should be saved as a new package.
            /// If the package id is not null, then the package will be updated.
            /// </remarks>
            public Guid? PackageId { get; set; }

            /// <summary>
            /// Gets or sets the type of the template.
            /// </summary>
            /// <value>The type of the template.</value>
            public TemplateType TemplateType { get; set; }

            /// <summary>
            /// Gets or sets the template id.
            /// </summary>
            /// <value>The template id.</value>
            public Guid? TemplateId { get; set; }

            /// <summary>
            /// Gets or sets a value indicating whether we should consolidate forwarded responses in this package on close.
            /// </summary>
            /// <value><c>true</c> if the consolidation should be computed; otherwise, <c>false</c>.</value>
            /// <remarks>Null if this field not set in the request.</remarks>
            public bool? AutoConsolidateForwardedResponses { get; set; }

            /// <summary>
            /// Gets or sets the response.
            /// </summary>
            /// <value>The response object.</value>
            [RelatedClass("SaveThisDraft_Resp", "SaveThisDraftResp", Direction.Forward, false, null)]
            public SaveDraftResponse Response { get; set; }

            public void AddFolderToDelete(Guid id)
            {
                FoldersToDelete.Add(new GuidBox { Id = id });
            }

            public void AddItemToDelete(Guid id)
            {
                ItemsToDelete.Add(new GuidBox { Id = id });
            }

            public void AddRecipientToDelete(Guid id)
            {
                RecipientsToDelete.Add(new GuidBox { Id = id });
            }

            public void AddRecipientsToDelete(IEnumerable<Guid> ids)
            {
                ((List<GuidBox>)RecipientsToDelete).AddRange(ids.Select(id => new GuidBox { Id = id }));
            }

            public void AddAttributeToDelete(Guid id)
            {
                AttributesToDelete.Add(new GuidBox { Id = id });
            }
        }

        /// <summary>
        /// Represents a response to a save draft operation.
        /// </summary>
        public class SaveDraftResponse
        {
            public Guid PackageId { get; set; }
        }
    }
}
