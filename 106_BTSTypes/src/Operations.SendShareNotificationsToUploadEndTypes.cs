/*
 * Declares the request and response shapes of several server operations, and the classes that send
 * them through a WSGSharp.Client. Each operation class keeps the client it was built with and maps
 * caller arguments into a private request object. It hands that object to the client along with
 * expression selectors that pick which of its members to use. Many request properties carry a
 * RelatedClassAttribute with two names. UploadEnd offers a blocking call and a split form:
 * BeginExecute returns a process id, which TryEndExecute polls once and EndExecute polls until the
 * operation has completed.
 */
using WSGSharp;
using Newtonsoft.Json;
using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        public sealed partial class SendShareNotificationsOperationClass : ISendShareNotificationsOperationClass
        {
            /// <summary>
            /// Sends an already built request as an asynchronous operation. The selector x =&gt; x
            /// hands over the whole request object, and the Func&lt;uint, TimeSpan&gt; argument is
            /// passed as null. ConfigureAwait(false) lets the continuation run without the caller's
            /// synchronization context, so a caller that blocks on the task from a UI thread does
            /// not wait on itself.
            /// </summary>
            private async Task ExecuteAsync(string repositoryId, SendShareNotificationsRequest request, string authenticationToken, System.Threading.CancellationToken cancellationToken)
            {
                await this.m_client.AsyncOperationExecuteAsync(repositoryId, request, (Expression<Func<SendShareNotificationsRequest, object>>)(x => x), authenticationToken, (Func<uint, TimeSpan>)null, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Body of the test notification operation: the two addresses given to
        /// SendTestNotificationOperationClass, with no related-class members and no response
        /// property.
        /// </summary>
        private class SendTestNotificationRequest : IOperationRequest
        {
            public string ReceiverEmail { get; set; }

            public string SenderEmail { get; set; }
        }

        public sealed class SendTestNotificationOperationClass :
            ISendTestNotificationOperationClass
        {
            /// <summary>
            /// Set once by the constructor and used by both Execute forms; the constructor stores
            /// whatever it is given, with no null check.
            /// </summary>
            private readonly WSGSharp.Client m_client;

            public SendTestNotificationOperationClass(WSGSharp.Client client)
            {
                this.m_client = client;
            }

            /// <summary>
            /// Builds the request from the two addresses and passes it to Create with a final true
            /// flag. Whatever Create returns is dropped, so the caller gets no result back.
            /// </summary>
            public void Execute(string receiverEmail, string senderEmail, string repositoryId, string authenticationToken = null)
            {
                this.m_client.Create<SendTestNotificationRequest>(new SendTestNotificationRequest
                {
                    ReceiverEmail = receiverEmail,
                    SenderEmail = senderEmail
                }, repositoryId, authenticationToken, true);
            }

            /// <summary>
            /// Same request as Execute, but sent through AsyncOperationExecuteAsync with the whole
            /// request selected by x =&gt; x and a null Func&lt;uint, TimeSpan&gt;.
            /// cancellationToken is passed on to the client.
            /// </summary>
            public async Task ExecuteAsync(string receiverEmail, string senderEmail, string repositoryId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default)
            {
                await this.m_client.AsyncOperationExecuteAsync(repositoryId, new SendTestNotificationRequest
                {
                    ReceiverEmail = receiverEmail,
                    SenderEmail = senderEmail
                }, (Expression<Func<SendTestNotificationRequest, object>>)(x => x), authenticationToken, (Func<uint, TimeSpan>)null, cancellationToken).ConfigureAwait(false);
            }
        }
        /// <summary>
        /// Names the outgoing package and a log error entry; only the package carries a
        /// RelatedClassAttribute, while LogErrorId is a plain string.
        /// </summary>
        private class SetExtractFilesErrorProcessedRequest :
            IOperationRequest
        {
            [WSGSharp.RelatedClassAttribute("SetExtractFilesErrorProcessed_OP", "OP")]
            public OutgoingPackage Package { get; set; }
            public string LogErrorId { get; set; }
        }

        /// <summary>
        /// Carries the reordered purpose responses. Response holds a
        /// SetPackagePurposeResponsesOrderResponse whose list is tagged with the same two names as
        /// the request's list.
        /// </summary>
        private class SetPackagePurposeResponsesOrderRequest :
            IOperationRequest
        {
            [WSGSharp.RelatedClassAttribute("SetPackagePurposeResponsesOrder_PckgPurpTmplResp", "PckgPurpTmplResp")]
            public IEnumerable<ProjectPurposeResponse> PackagePurposeResponses { get; set; }

            [WSGSharp.RelatedClassAttribute("SetPackagePurposeResponsesOrder_Resp", "SetPackagePurposeResponsesOrderResp")]
            public SetPackagePurposeResponsesOrderResponse Response { get; set; }
        }

        private class SetPackagePurposeResponsesOrderResponse
        {
            [WSGSharp.RelatedClassAttribute("SetPackagePurposeResponsesOrder_PckgPurpTmplResp", "PckgPurpTmplResp")]
            public IEnumerable<ProjectPurposeResponse> PackagePurposeResponses { get; set; }
        }

        private class SetPackagePurposeTemplatesOrderResponse
        {
            [WSGSharp.RelatedClassAttribute("SetPackagePurposeTemplatesOrder_PckgPurpTmpl", "PckgPurpTmpl")]
            public IEnumerable<ProjectPurpose> PackagePurposeTemplates { get; set; }
        }

        /// <summary>
        /// Same request/response pairing as the responses reorder above, for purpose templates;
        /// SetPackagePurposeTemplatesOrderResponse mirrors the request's list with identical
        /// attribute names.
        /// </summary>
        private class SetPackagePurposeTemplatesOrderRequest :
            IOperationRequest
        {
            [WSGSharp.RelatedClassAttribute("SetPackagePurposeTemplatesOrder_PckgPurpTmpl", "PckgPurpTmpl")]
            public IEnumerable<ProjectPurpose> PackagePurposeTemplates { get; set; }

            [WSGSharp.RelatedClassAttribute("SetPackagePurposeTemplatesOrder_Resp", "SetPackagePurposeTemplatesOrderResp")]
            public SetPackagePurposeTemplatesOrderResponse Response { get; set; }
        }

        /// <summary>
        /// Identifies a project and a file by Guid and sends a Validate flag with them; the outcome
        /// is read from Response.
        /// </summary>
        private class SetDxMRequest :
            IOperationRequest
        {
            public Guid ProjectId { get; set; }

            public Guid FileId { get; set; }

            public bool Validate { get; set; }
            
            [WSGSharp.RelatedClassAttribute("SetProjectDxM_Resp", "SetProjectDxMResp")]
            public SetDxMResponse Response { get; set; }
        }

        /// <summary>
        /// The constructor gives each of the eight issue lists an empty List, so a freshly built
        /// response can be enumerated and added to without null checks. A setter can still replace
        /// any list, including with null.
        /// </summary>
        public class SetDxMResponse
        {
            public SetDxMResponse()
            {
                this.NotExistingParticipants = new List<StringBox>();
                this.NotExistingAttributes = new List<StringBox>();
                this.NotExistingPurposes = new List<StringBox>();
                this.InvalidCells = new List<StringBox>();
                this.CriticalIssues = new List<StringBox>();
                this.MismatchedProjects = new List<StringBox>();
                this.DuplicateRecipients = new List<StringBox>();
                this.DuplicateParticipants = new List<StringBox>();
            }

            public Guid DxMatrixId { get; set; }

            public ICollection<StringBox> NotExistingParticipants { get; set; }

            public ICollection<StringBox> NotExistingAttributes { get; set; }

            public ICollection<StringBox> NotExistingPurposes { get; set; }

            public ICollection<StringBox> InvalidCells { get; set; }

            public ICollection<StringBox> CriticalIssues { get; set; }

            public ICollection<StringBox> MismatchedProjects { get; set; }

            public ICollection<StringBox> DuplicateRecipients { get; set; }

            public ICollection<StringBox> DuplicateParticipants { get; set; }

            /// <summary>
            /// Wraps each issue text in an object with a single Value property rather than a bare
            /// string.
            /// </summary>
            public class StringBox
            {
                public string Value { get; set; }
            }
        }

        /// <summary>
        /// Carries two template lists whose attributes differ in the first name but share
        /// PckgItemAttrTmpl as the second; SetProjectSetItemAttributeTemplatesOrderResponse mirrors
        /// both lists.
        /// </summary>
        private class SetProjectSetItemAttributeTemplatesOrderRequest :
            IOperationRequest
        {
            [WSGSharp.RelatedClassAttribute("SetPackageItemAttributeTemplatesOrder_PckgItemAttrTmpl", "PckgItemAttrTmpl")]
            public IEnumerable<ProjectSetItemAttributeTemplate> PackageItemAttributeTemplates { get; set; }

            [WSGSharp.RelatedClassAttribute("SetSubtypeAttributeTemplatesOrder_PckgItemAttrTmpl", "PckgItemAttrTmpl")]
            public IEnumerable<PackageSubtypeTemplate> SubtypeAttributeTemplates { get; set; }

            [WSGSharp.RelatedClassAttribute("SetPackageItemAttributeTemplatesOrder_Resp", "SetPackageItemAttributeTemplatesOrderResp")]
            public SetProjectSetItemAttributeTemplatesOrderResponse Response { get; set; }
        }

        private class SetProjectSetItemAttributeTemplatesOrderResponse
        {
            [WSGSharp.RelatedClassAttribute("SetPackageItemAttributeTemplatesOrder_PckgItemAttrTmpl", "PckgItemAttrTmpl")]
            public IEnumerable<ProjectSetItemAttributeTemplate> PackageItemAttributeTemplates { get; set; }

            [WSGSharp.RelatedClassAttribute("SetSubtypeAttributeTemplatesOrder_PckgItemAttrTmpl", "PckgItemAttrTmpl")]
            public IEnumerable<PackageSubtypeTemplate> SubtypeAttributeTemplates { get; set; }
        }

        /// <summary>
        /// Holds the package sent in and the result fields (Success, BlobUri, TaskId, LogErrorId,
        /// ErrorMessage) in one object; TaskId is nullable, so it can be absent.
        /// </summary>
        private class SubmitCoverLetterOperation :
            IOperationRequest
        {
            [WSGSharp.RelatedClassAttribute("SubmitCoverLetter_OP", "OP")]
            public OutgoingPackage Package { get; set; }

            public bool Success { get; set; }

            public string BlobUri { get; set; }

            public Guid? TaskId { get; set; }
            
            public string LogErrorId { get; set; }
            
            public string ErrorMessage { get; set; }
        }

        /// <summary>
        /// Its only members are a project Guid and the attribute name/value pairs, and neither
        /// carries a RelatedClassAttribute.
        /// </summary>
        private class SyncPWProjectAttributesRequest :
            IOperationRequest
        {
            public Guid ProjectId { get; set; }

            public ICollection<PWAttributeTypes.PWAttribute> Attributes { get; set; }
        }

        private class UnlockResponsesOperationResponse
        {
            [WSGSharp.RelatedClassAttribute("UnlockResponseResp_OPResp", "OPResp")]
            public OutgoingPackagePossibleItemResponse ResponseType { get; set; }
        }

        /// <summary>
        /// Names the package and the item response to unlock; Response holds an
        /// UnlockResponsesOperationResponse whose ResponseType is the result.
        /// </summary>
        private class UnlockResponsesOperation :
            IOperationRequest
        {
            [WSGSharp.RelatedClassAttribute("UnlockResponse_OP", "OP")]
            public OutgoingPackage Package { get; set; }

            [WSGSharp.RelatedClassAttribute("UnlockResponse_OPItemResp", "OPItemResp")]
            public OutgoingPackageItemResponse TargetResponse { get; set; }

            [WSGSharp.RelatedClassAttribute("UnlockResponse_Resp", "UnlockResponseResp")]
            public UnlockResponsesOperationResponse Response { get; set; }
        }

        /// <summary>
        /// Public request listing the operations to run. The constructor starts Operations as an
        /// empty list so entries can be added at once, and each entry's Start and WaitSynchronously
        /// flags travel with its Name.
        /// </summary>
        public class UpgradeServiceRequest :
            IOperationRequest
        {
            public UpgradeServiceRequest()
            {
                this.Operations =
                    new List<OperationRequest>();
            }

            public ICollection<OperationRequest> Operations { get; set; }

            [WSGSharp.RelatedClassAttribute("UpgradeService_Resp", "UpgradeServiceResp")]
            public UpgradeServiceResponse Response { get; set; }

            /// <summary>
            /// One entry per named operation; its constructor also starts AdditionalParameters
            /// empty, so key/value pairs can be added directly.
            /// </summary>
            public sealed class OperationRequest
            {
                public OperationRequest()
                {
                    this.AdditionalParameters =
                        new List<AdditionalParameter>();
                }

                public string Name { get; set; }

                public bool Start { get; set; }

                public bool WaitSynchronously { get; set; }

                public ICollection<AdditionalParameter> AdditionalParameters { get; set; }
            }

            public class AdditionalParameter
            {
                public string Key { get; set; }

                public string Value { get; set; }
            }
        }

        /// <summary>
        /// Result of the upgrade request: an instance id and one OperationUpgrade per reported run,
        /// with Upgrades starting empty.
        /// </summary>
        public class UpgradeServiceResponse
        {
            public UpgradeServiceResponse()
            {
                this.Upgrades = new List<OperationUpgrade>();
            }

            public string InstanceId { get; set; }

            public ICollection<OperationUpgrade> Upgrades { get; set; }
        }

        /// <summary>
        /// Per-run report; Status and TimeElapsed are kept as strings here, not as an enum or a
        /// TimeSpan.
        /// </summary>
        public sealed class OperationUpgrade
        {
            public Guid RunId { get; set; }

            public string Message { get; set; }

            public string Name { get; set; }

            public string Status { get; set; }

            public string TimeElapsed { get; set; }
        }

        /// <summary>
        /// Wire shape of UploadEnd: one TransactionId/FileName pair per upload, filled from
        /// UploadEndIn by UploadEndOperationClass.
        /// </summary>
        private sealed class UploadEndRequest :
            IOperationRequest
        {
            public ICollection<UploadEndRequestInfo> Uploads { get; set; }

            [WSGSharp.RelatedClassAttribute("UploadEnd_Resp", "UploadEndResp")]
            public UploadEndResponse Response { get; set; }

            public class UploadEndRequestInfo
            {
                public string TransactionId { get; set; }

                public string FileName { get; set; }
            }
        }

        /// <summary>
        /// Pairs each transaction id with the File produced for it, so callers can match each
        /// result to its input by transaction id.
        /// </summary>
        private sealed class UploadEndResponse
        {
            public ICollection<UploadEndResponseInfo> NewFiles { get; set; }

            public class UploadEndResponseInfo
            {
                public string TransactionId { get; set; }

                public File File { get; set; }
            }
        }
        public sealed partial class UploadEndOperationClass :
             IUploadEndOperationClass
        {
            /// <summary>
            /// Set once by the constructor and used by Execute, BeginExecute and TryEndExecute.
            /// </summary>
            private readonly WSGSharp.Client m_client;

            public UploadEndOperationClass(WSGSharp.Client client)
            {
                this.m_client = client;
            }

            /// <summary>
            /// Runs UploadEnd and waits for its result. Each input is mapped field by field, and
            /// ToList builds the list before sending, so a lazy input sequence is enumerated
            /// exactly once. For input [{UploadTransactionId = "t1", FileName = "a.dgn"}] the
            /// request holds Uploads [{TransactionId = "t1", FileName = "a.dgn"}], and each entry
            /// of Response.NewFiles comes back as an UploadEndOut with its id and File. A null
            /// input makes Select throw ArgumentNullException.
            /// </summary>
            public IEnumerable<UploadEndOut> Execute(string repositoryId, IEnumerable<UploadEndIn> input, string authenticationToken = null)
            {
                var request = new UploadEndRequest
                {
                    Uploads = input.Select(
                         x => new UploadEndRequest.UploadEndRequestInfo
                         {
                             FileName = x.FileName,
                             TransactionId = x.UploadTransactionId
                         }).ToList()
                };
                // Create gets the Uploads selector for what to send and the Response selector for
                // what to read back. The result relies on Response and NewFiles being set, and
                // ToList fixes the mapped output before returning.
                return this.m_client.Create<UploadEndRequest>(
                    request,
                    x => x.Uploads,
                    x => x.Response,
                    repositoryId,
                    authenticationToken).Response.NewFiles.Select(
                     x => new UploadEndOut
                     {
                         File = x.File,
                         UploadTransactionId = x.TransactionId
                     }).ToList();
            }

            /// <summary>
            /// Starts the same request without waiting and returns the process id that
            /// TryEndExecute and EndExecute take. Only Uploads is selected here; the response is
            /// fetched later by polling.
            /// </summary>
            public System.Guid BeginExecute(
                string repositoryId,
                IEnumerable<UploadEndIn> input,
                string authenticationToken = null)
            {
                var request = new UploadEndRequest
                {
                    Uploads = input.Select(
                         x => new UploadEndRequest.UploadEndRequestInfo
                         {
                             FileName = x.FileName,
                             TransactionId = x.UploadTransactionId
                         }).ToList()
                };
                return this.m_client.StartAsyncOperation(
                    repositoryId,
                    request,
                    x => x.Uploads,
                    authenticationToken);
            }

            /// <summary>
            /// Blocks the calling thread until TryEndExecute reports completion, sleeping
            /// polingInterval between polls. There is no timeout or cancellation, so the loop runs
            /// for as long as the operation stays incomplete.
            /// </summary>
            public IEnumerable<UploadEndOut> EndExecute(
                System.Guid processId,
                TimeSpan polingInterval = default(
                    TimeSpan),
                string authenticationToken = null)
            {
                // default(TimeSpan) is zero, so an omitted or zero interval becomes one second;
                // any other value, negative ones included, goes to Thread.Sleep unchanged.
                if (polingInterval == default(TimeSpan))
                {
                    polingInterval = TimeSpan.FromMilliseconds(1000);
                }

                IEnumerable<UploadEndOut> ret;
                // Each pass makes one request through TryEndExecute. ret holds the output of the
                // last pass, the one that returned true.
                while (!this.TryEndExecute(processId, out ret, authenticationToken))
                {
                    System.Threading.Thread.Sleep(polingInterval);
                }

                return ret;
            }

            public bool TryEndExecute(
                System.Guid processId,
                out IEnumerable<UploadEndOut> output,
                string authenticationToken = null)
            {
                // One poll: asks for the state of processId, with Response selected as the part to
                // fill in.
                var polling = this.m_client.GetAsyncOperationResponse<UploadEndRequest>(
                    processId,
                    x => x.Response,
                    authenticationToken);
                // Output is built only once the operation reports completion, mapping NewFiles the
                // same way Execute does, but into an array.
                if (polling.Completed)
                {
                    output = polling.OperationRequest.Response.NewFiles.Select(
                        x => new UploadEndOut
                        {
                            File = x.File,
                            UploadTransactionId = x.TransactionId
                        }).ToArray();
                }
                else
                {
                    // Not finished yet: output is null and false is returned, so callers must
                    // check the return value before using output.
                    output = null;
                }

                return polling.Completed;
            }

            /// <summary>
            /// Caller-side input: an upload's transaction id and the file name sent with it.
            /// </summary>
            public class UploadEndIn
            {
                public string UploadTransactionId { get; set; }

                public string FileName { get; set; }
            }

            /// <summary>
            /// Caller-side result, one per entry of the response's NewFiles.
            /// </summary>
            public class UploadEndOut
            {
                public string UploadTransactionId { get; set; }

                public File File { get; set; }
            }
        }
    }
}
