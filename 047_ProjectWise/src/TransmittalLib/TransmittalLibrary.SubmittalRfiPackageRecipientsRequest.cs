/*
 * Builds a request for incoming package recipients that are scoped by a connect key and filtered
 * to one RFI. It also describes the nested data to bring back with each recipient. The request is
 * returned unsent.
 */
using System.IO;
using System.Linq;
using Attachment = BTSTypes.Attachment;
using BTSTypes;
using WSGSharp;
using System.Linq.Expressions;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// The id argument supplies both values: its BentleyConnectKey is the scope and its Id is
        /// the value matched against each recipient's RFI.
        /// </summary>
        public static IGetAllRequestMessage<IncomingPackageRecipient> GetSubmittalRfiPackageRecipients(Repository repo, PackageId id)
        {

                // The shape lambda asks for each recipient's account, its answers and each
                // answer's advisory answers with their advisor recipient. Every file in both
                // levels is returned with its bindings.
                return repo.IncomingPackageRecipients.GetAllRequest(
                id.BentleyConnectKey,
                r => new
                {
                    r,
                    r.ProjectParticipant.Account,
                    Answers = r.Answers.Select(
                        a => new
                        {
                            a,
                            Files = a.Files.Select(
                                qaf => new 
                                {
                                    qaf.Id,
                                    qaf.File,
                                    qaf.File.Bindings
                                }
                        ),
                            AdvisoryAnswers = a.AdvisoryAnswers.Select(
                                advA => new 
                                { 
                                    advA, 
                                    advA.AdvisorRecipient, 
                                    Files = advA.Files.Select( 
                                        qaf => new 
                                        { 
                                            qaf.Id, 
                                            qaf.File, 
                                            qaf.File.Bindings 
                                        }
                                )
                            } )
                        }
                    )
                }
                ,
                r => r.RFI.Id == id.Id
                );
        }
    }
}
