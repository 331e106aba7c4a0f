/*
 * Retrieves the outgoing RFIs that were forwarded from a given incoming RFI and that are answered,
 * closed or superseded, and converts each one into a PWForwardedRFIInfo. A single GetAll call
 * names all the nested data the conversion reads: recipients with their linked project's
 * organization and name, and questions with their files, answers, answer files and bindings,
 * templatable properties and templates.
 */
using System.Linq;
using BTSTypes;

namespace Bentley.Deliverables.Gateway
{
    /// <summary>
    /// Provides methods for safely consuming and managing deliverables using Bentley Connect.
    /// </summary>
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// transmittalUri identifies the incoming RFI: its BentleyConnectKey selects the project
        /// and its Id is compared with each RFI's ForwardedFromIncomingRfiId.
        /// </summary>
        public Bentley.Deliverables.Gateway.TransmittalTypes.PWForwardedRFIInfo[] GetForwardedRFIs(ILogContext logScope, PackageId transmittalUri)
        {
            LogContextHelper.CreateTransmittalScope(logScope, "GetForwardedRFIs", transmittalUri)
                .Log("Client.OutgoingRFIs.GetAll");

            // In the first lambda, each entry lists a navigation path to load. An RFI whose status
            // is not Answered, CLOSED or Superseded is excluded by the second lambda, even when it
            // was forwarded from this RFI.
            var partialRfis = m_wsgClient.OutgoingRFIs.GetAll(transmittalUri.BentleyConnectKey, rfi => new
            {
                rfi,
                Recipients = rfi.Recipients.Select(r => new
                {
                    r,
                    ProjectLink = new
                    {
                        OrganizationName = r.ProjectLink.LinkedProjectInfo.OrganizationName,
                        Name = r.ProjectLink.LinkedProjectInfo.Name
                    }
                }),
                Questions = rfi.Questions.Select(q => new
                {
                    q,
                    Files = q.Files.Select(qf => new
                    {
                        Id = qf.Id,
                        Name = qf.File.Name
                    }),
                    Answers = q.Answers.Select(qa => new
                    {
                        qa,
                        Files = qa.Files.Select(qaf => new
                        {
                            Id = qaf.Id,
                            File = qaf.File,
                            Bindings = qaf.File.Bindings
                        }),
                        TemplatableProperties = qa.TemplatableProperties.Select(p => new
                        {
                            p,
                            Template = p.Template,
                            Attributes = p.Template.Attributes
                        })
                    }),
                    Templates = q.RecipientAnswerPropertyTemplates.Select(p => new
                    {
                        p,
                        PredefinedValues = p.PredefinedValues,
                        Attributes = p.Attributes
                    })
                }),

                TemplatableProperties = rfi.TemplatableProperties.Select(p => new
                {
                    p,
                    Id = p.Template.Id
                }),
                TemplatablePropertyTemplates = rfi.TemplatablePropertyTemplates.Select(p => new
                {
                    p,
                    Attributes = p.Attributes,
                    PredefinedValues = p.PredefinedValues
                })
            },
                rfi => rfi.ForwardedFromIncomingRfiId == transmittalUri.Id && (rfi.IssueStatus == BRIRIBEX.Model.Enum.IssueStatus.Answered || rfi.IssueStatus == BRIRIBEX.Model.Enum.IssueStatus.CLOSED || rfi.IssueStatus == BRIRIBEX.Model.Enum.IssueStatus.Superseded));

            // The same project key and log scope are passed to every conversion, and the last
            // argument is always null. The result is an array with one entry per matching RFI, in
            // the order GetAll returns them.
            return partialRfis.Select(x =>
                Bentley.Deliverables.Gateway.TransmittalTypes.PWForwardedRFIInfo.From(transmittalUri.BentleyConnectKey, logScope, x, null)
            ).ToArray();
        }
    }
}
