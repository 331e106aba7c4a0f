/*
 * Typed WSGSharp class for OutgoingRFIQuestion. Its Create and CreateRequest both build a new
 * question from an RFI id, text, priority and an optional finder and date. Create runs the
 * inherited Create with an optional token, while CreateRequest returns a request message from
 * m_client.
 */
using System;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class OutgoingRFIQuestionClass : Class<OutgoingRFIQuestion>, IOutgoingRFIQuestionClass
    {
        public OutgoingRFIQuestionClass(Client client, string className) : base(client, className)
        {
        }

        public OutgoingRFIQuestion Create(string repositoryId, Guid rfiId, string text, PackageQuestionPriority priority, string foundBy = null, DateTime? foundDate = null, string authenticationToken = null)
        {
            // The lambda lists Text, RFI, Priority, FoundBy and FoundDate; FoundBy and FoundDate
            // stay null when the caller omits them. The RFI stub holds only rfiId.
            return Create(repositoryId, new OutgoingRFIQuestion { Text = text, RFI = new OutgoingRFI { Id = rfiId }, Priority = priority, FoundBy = foundBy, FoundDate = foundDate }, x => new { x.Text, x.RFI, x.Priority, x.FoundBy, x.FoundDate }, authenticationToken);
        }

        public ICreateRequestMessage<OutgoingRFIQuestion> CreateRequest(string repositoryId, Guid rfiId, string text, PackageQuestionPriority priority, string foundBy = null, DateTime? foundDate = null)
        {
            return m_client.CreateRequest(new OutgoingRFIQuestion { Text = text, RFI = new OutgoingRFI { Id = rfiId }, Priority = priority, FoundBy = foundBy, FoundDate = foundDate }, x => new { x.Text, x.RFI, x.Priority, x.FoundBy, x.FoundDate }, repositoryId);
        }
    }
}
