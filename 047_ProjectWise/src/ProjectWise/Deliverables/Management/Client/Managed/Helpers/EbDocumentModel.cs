/*
 * Extends the object model with revision, approval status and state text.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public class EbDocumentModel : EbObjectModel
    {
        public string Revision { get; set; }
        public string ApprovalStatus { get; set; }
        public string State { get; set; }
    }
}
