/*
 * Builds the transmittal and response summary shown for one document. It asks the service for
 * organization-wide related items, waits at most two minutes, and translates the reply into a
 * PWDocumentDisplayInfo. The private helper races the service call against a delay. The public
 * method runs that helper on the thread pool and waits with a token that is cancelled after two
 * minutes, so a cancelled wait comes back as WasCanceled instead of an exception. A transmittal is
 * kept only when its project URI resolves in the active datasource and it is not an attachment.
 * Every response is copied, with its type derived from Type or Reaction.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operations;
using ProjectWise;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TransmittalTypes;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Returns the service reply if it finishes within 120 seconds. When the delay finishes
        /// first, it throws TimeoutException; this includes the case where ct cancels the delay
        /// early. ct only shortens the delay and is not passed to the service call.
        /// </summary>
        private async System.Threading.Tasks.Task<BTSTypes.Operations.GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsyncWithTimeout(string externalId, BRIRIBEX.Model.Enum.FileSourceType type, int revision, string altExtId, CancellationToken ct)
        {
            const int timeOut = 120;

            var response = this.WsgClient.Operations.GetOrganizationWideRelatedItemsInfoAsync(externalId, Guid.Empty, type, revision, altExtId);
            System.Threading.Tasks.Task t = await System.Threading.Tasks.Task.WhenAny(response, System.Threading.Tasks.Task.Delay(TimeSpan.FromSeconds(timeOut), ct));
            if (t == response)
            {
                // The response task has finished at this point, so Result does not block; a
                // faulted call rethrows its exception wrapped in an AggregateException.
                return response.Result;
            }
            throw new TimeoutException();
        }

        public PWDocumentDisplayInfo GetTransmittalDocumentDisplayInfo(Guid documentId, int revision, Guid altDocId)
        {
            Datasource ds = Datasource.CreateFromActive();
            PWDocumentDisplayInfo pwDocumentDisplayInfo = new PWDocumentDisplayInfo();

            CancellationTokenSource cts = new CancellationTokenSource();
            cts.CancelAfter(TimeSpan.FromMinutes(2));

            // A Guid.Empty altDocId is sent as null, so no alternate id reaches the service.
            var task = System.Threading.Tasks.Task.Run(() => this.GetOrganizationWideRelatedItemsInfoAsyncWithTimeout(documentId.ToString(),
                BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal, revision, Guid.Empty != altDocId ? altDocId.ToString() : null, cts.Token), cts.Token);

            try
            {
                // Wait throws OperationCanceledException once the two-minute token fires, whether
                // or not the task has completed.
                task.Wait(cts.Token);
            }
            catch (OperationCanceledException)
            {
                pwDocumentDisplayInfo.WasCanceled = true;
                return pwDocumentDisplayInfo;
            }

            var relatedItemsInfoResponse = task.Result;

            var transmittalsInfo = relatedItemsInfoResponse.Transmittals;

            List<PWTransmittalDashboardInfo> pwTransmittals = new List<PWTransmittalDashboardInfo>();

            // The same dictionary is passed to every GetIdByUri call in the loop, so it is shared
            // by all transmittals in this reply.
            Dictionary<string, int> projectIdsPerTr = new Dictionary<string, int>();

            foreach (var transmInfo in transmittalsInfo)
            {
                var projectId = GetIdByUri(ds, transmInfo.PrUri, projectIdsPerTr);
                // A project id of -1 drops the transmittal, and so does IsAttachment.
                if (projectId != -1 && !transmInfo.IsAttachment)
                {
                    // Submittal takes precedence over issue date. IsSubmittal true gives Sent even
                    // when IssueDate is set; otherwise an IssueDate gives Issued and none gives
                    // Draft.
                    TransmittalTypes.TransmittalStatuses status = transmInfo.IsSubmittal
                        ? TransmittalStatuses.Sent
                        : transmInfo.IssueDate.HasValue
                            ? TransmittalStatuses.Issued
                            : TransmittalStatuses.Draft;
                    var pwTransmittalDashboardInfo = new TransmittalTypes.PWTransmittalDashboardInfo(status, transmInfo.IsRFI)
                    {
                        PwPrId = projectId,
                        BentleyConnectKey = transmInfo.PrUri,
                        Id = transmInfo.Id.ToString(),
                        Code = transmInfo.Code,
                        Name = transmInfo.Name,
                        IssueDate = transmInfo.IssueDate,
                        PurposeName = transmInfo.PurposeName
                    };
                    pwTransmittals.Add(pwTransmittalDashboardInfo);
                }
            }

            pwDocumentDisplayInfo.Transmittals = pwTransmittals.ToArray();
            // A null Responses list is treated as empty, so Responses ends up as an empty array
            // rather than null.
            var responses = relatedItemsInfoResponse.Responses ?? new ResponseInfo[] { };

            List<PWDocResponse> pwDocResponses = new List<PWDocResponse>();

            foreach (var response in responses)
            {
                // Recipient fills both eBPersonUri and PersonEmail. Type comes from the explicit
                // response type when one is set; otherwise a Positive reaction gives Approved, any
                // other reaction gives Rejected, and no type or reaction gives Information. A null
                // attachment list stays null, and each attachment's ExternalId is converted to a
                // ProjectWise document guid.
                var pwResponse = new TransmittalTypes.PWDocResponse()
                {
                    eBTransmittalUri = response.TrId.ToString(),
                    PackageItemId = response.ItemId,
                    eBPersonUri = response.Recipient,
                    Comment = response.Comment,
                    ResponseDate = response.ReceiveDate,
                    PersonEmail = response.Recipient,
                    ResponseId = response.Id,
                    Response = new TransmittalTypes.TransmittalResponse()
                    {
                        Name = response.Name,
                        Type = response.Type.HasValue ? response.Type.Value.ToPWResponseType() :
                            response.Reaction.HasValue ?
                                  response.Reaction.Value == BRIRIBEX.Model.Enum.PackageQuestionAnswerReactionType.Positive
                                      ? TransmittalTypes.PWResponseType.Approved : TransmittalTypes.PWResponseType.Rejected
                                : TransmittalTypes.PWResponseType.Information
                    },
                    Attachments = response.Attachments == null
                    ? null
                    : response.Attachments.Select(f => new PWResponseAttachment()
                    {
                        FileName = f.Name,
                        PWAttachmentGuid = TransmittalLib.Helpers.PWHelper.GetPWDocId(f.ExternalId, null)
                    }).ToArray()
                };
                pwDocResponses.Add(pwResponse);
            }
            pwDocumentDisplayInfo.Responses = pwDocResponses.ToArray();

            return pwDocumentDisplayInfo;
        }
    }
}
