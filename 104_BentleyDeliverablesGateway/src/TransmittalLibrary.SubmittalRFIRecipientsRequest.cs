/*
 * Builds the request that fetches the incoming package recipients of one RFI, together with
 * everything needed to show their answers. That includes each recipient's delegate and user info,
 * the reviewer of each answer, answer files with their bindings, advisory answers with their
 * advisor, iteration, sibling advisory answers and files, and the templated properties with their
 * templates, attributes and predefined values. The shape of the nested selection decides which
 * related data comes back in the same request.
 */
using System.Linq;
using BTSTypes;
using WSGSharp;


namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// The repository id comes from the package's BentleyConnectKey, and the filter keeps only
        /// recipients whose RFI id equals id.Id. The selector names each related item the response
        /// must include. Nested Select calls reach into collections, so each answer brings its own
        /// files, advisory answers and properties. An advisory answer also pulls the advisory
        /// answers of its parent answer, but only their advisor ids. Adding or dropping a member
        /// here changes what the returned recipients have filled in.
        /// </summary>
        private static IGetAllRequestMessage<IncomingPackageRecipient> GetSubmittalRfiPackageRecipients(Repository repo, PackageId id) =>
                                                               repo.IncomingPackageRecipients.GetAllRequest(id.BentleyConnectKey,
                                                                r => new
                                                                {
                                                                    r,
                                                                    r.DelegatedTo.Id,
                                                                    r.ProjectParticipant.UserInfo,
                                                                    Answers = r.Answers.Select(a => new
                                                                    {
                                                                        a,
                                                                        a.Reviewer.UserInfo,
                                                                        Files = a.Files.Select(qaf => new
                                                                        {
                                                                            qaf.Id,
                                                                            qaf.File,
                                                                            qaf.File.Bindings
                                                                        }),
                                                                        AdvisoryAnswers = a.AdvisoryAnswers.Select(advA => new
                                                                        {
                                                                            advA,
                                                                            advA.AdvisorRecipient,
                                                                            advA.Answer.Iteration,
                                                                            AdvisoryAnswers = advA.Answer.AdvisoryAnswers.Select(s => new
                                                                            {
                                                                                s,
                                                                                s.AdvisorRecipient.Id
                                                                            }),
                                                                            Files = advA.Files.Select(qaf => new
                                                                            {
                                                                                qaf.Id,
                                                                                qaf.File,
                                                                                qaf.File.Bindings
                                                                            }),
                                                                            TemplatableProperties = advA.TemplatableProperties.Select(p => new
                                                                            {
                                                                                p,
                                                                                p.Template,
                                                                                p.Template.Attributes,
                                                                                p.Template.PredefinedValues
                                                                            })
                                                                        }),
                                                                        TemplatableProperties = a.TemplatableProperties.Select(p => new
                                                                        {
                                                                            p,
                                                                            p.Template,
                                                                            p.Template.Attributes,
                                                                            p.Template.PredefinedValues
                                                                        })
                                                                    })
                                                                }, r => r.RFI.Id == id.Id);
    }
}
