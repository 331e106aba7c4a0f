/*
 * Answers two queries against the web service client behind WsgClient. GetForwardedRFIs lists
 * outgoing RFIs forwarded from one incoming RFI, loading their recipients, questions, answers and
 * files, and converts each into a PWForwardedRFIInfo. GetEnabledProjects turns ProjectWise project
 * ids into keys, keeps those of enabled owned projects, and turns them back into ProjectWise ids.
 */
using System;
using System.Linq;
using BTSTypes;
using TransmittalTypes;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {

        public TransmittalTypes.PWForwardedRFIInfo[] GetForwardedRFIs(TransmittalTypes.PackageId transmittalUri)
        {
           
                // GetAll gets the connect key, a projection choosing the related data to load, and
                // a filter. Only RFIs with ForwardedFromIncomingRfiId equal to transmittalUri.Id
                // and status Answered, ReadyToSend or ForwardedToSource are kept.
                var result = WsgClient.OutgoingRFIs.GetAll(transmittalUri.BentleyConnectKey,
                                            rfi => new
                                            {
                                                rfi,
                                                Recipients = rfi.Recipients.Select(r => new
                                                {
                                                    r,
                                                    ProjectLink = new
                                                    {
                                                        r.ProjectLink.LinkedProjectCompanyName,
                                                        r.ProjectLink.LinkedProjectName
                                                    }
                                                }),
                                                Questions = rfi.Questions.Select(q => new
                                                {
                                                    q,
                                                    Files = q.Files.Select(qf => new { qf.Id, qf.File.Name }),
                                                    Answers = q.Answers.Select(qa => new
                                                    {
                                                        qa,
                                                        Files = qa.Files.Select(qaf => new { qaf.Id, qaf.File, qaf.File.Bindings })
                                                    })
                                                })
                                            },
                                            rfi => rfi.ForwardedFromIncomingRfiId == transmittalUri.Id &&
                           (
                            rfi.IssueStatus == IssueStatus.Answered ||
                            rfi.IssueStatus == IssueStatus.ReadyToSend ||
                            rfi.IssueStatus == IssueStatus.ForwardedToSource
                           ));

                // Each record is converted with the same connect key, so an empty result gives an
                // empty array.
                return result.Select(x =>
                           TransmittalTypes.PWForwardedRFIInfo.From(transmittalUri.BentleyConnectKey, x))
                     .ToArray();
            

        }

        /// <summary>
        /// Gets all the project ids from pwProjectsFilter that are BTS enabled
        /// </summary>
        public Guid[] GetEnabledProjects(Guid[] pwProjectsFilter)
        {
            // A null filter throws, but an empty one returns early below without opening a
            // datasource or calling the service.
            if (pwProjectsFilter == null)
            {
                throw new ArgumentException("pwProjectsFilter is null");
            }

            if (pwProjectsFilter.Length == 0)
            {
                return new Guid[0];
            }

            // The same datasource goes to both id conversions, so the lookups in both directions
            // use one ProjectWise source.
            var pwDs = ProjectWise.Datasource.CreateFromActive();
            var bcKeys = GetBCProjectsIds(pwDs, pwProjectsFilter);
            // If no keys are found, the service call is skipped.
            if (!bcKeys.Any())
            {
                return new Guid[0];
            }
                // Owned projects are kept when IsEnabled is true and their BentleyConnectKey is in
                // bcKeys. For example, if keys A and B come back and only B is enabled, then only
                // B is mapped back.
                var enabled = WsgClient.Operations.GetAllOwnedProjects(null).Where(x => x.IsEnabled && bcKeys.Contains(x.BentleyConnectKey)).Select(x => x.BentleyConnectKey).ToList();
                return GetPwGuids(pwDs, enabled);
            
        }

    }

}
