/*
 * Builds a WSG get-all request for the incoming recipients of one package, using a projection to
 * name the related records wanted with each recipient, down to nested answers, advisory answers,
 * files and template properties. The method returns the request message without sending it.
 */
using Bentley.Connect.Client;
using BRIRIBEX.Model.Enum;
using BTS.Utility;
using BTSTypes;
using ProjectWise.Managed.API;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.Remoting.Contexts;
using System.Security;
using WSG = WSGSharp;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        private static WSG.IGetAllRequestMessage<IncomingPackageRecipient> GetSubmittalRfiPackageRecipients(Repository repo, PackageId id)
        {
            // The anonymous shape names which related entities are requested with each recipient.
            // Advisory answers reached through the parent answer request only the advisory answer
            // and its advisor recipient's id. The filter keeps recipients whose RFI id equals
            // id.Id, while id.BentleyConnectKey is passed as a separate argument.
            return repo.IncomingPackageRecipients.GetAllRequest(id.BentleyConnectKey, r => new
            {
                r,
                r.DelegatedTo.Id,
                r.ProjectParticipant.UserInfo,
                Answers = r.Answers.Select(a => new
                {
                    a,
                    a.Reviewer.UserInfo,
                    Files = a.Files.Select(qaf => new { qaf.Id, qaf.File, qaf.File.Bindings }),
                    AdvisoryAnswers = a.AdvisoryAnswers.Select(advA => new
                    {
                        advA,
                        advA.AdvisorRecipient,
                        Iteration = advA.Answer.Iteration,
                        AdvisoryAnswers = advA.Answer.AdvisoryAnswers.Select(s => new { s, s.AdvisorRecipient.Id }),
                        Files = advA.Files.Select(qaf => new { qaf.Id, qaf.File, qaf.File.Bindings }),
                        TemplatableProperties = advA.TemplatableProperties.Select(p => new { p, p.Template, p.Template.Attributes, p.Template.PredefinedValues }),
                    }),
                    TemplatableProperties = a.TemplatableProperties.Select(p => new { p, p.Template, p.Template.Attributes, p.Template.PredefinedValues }),
                })
            }, r => r.RFI.Id == id.Id, 0u, 0u);
        }
    }
}
