/*
 * Persists a user's responses to an incoming transmittal package in two phases. PrepareResponse
 * walks each response's attachments and uploads new ones, ProjectWise documents through the active
 * datasource and local files by path. It collects added, removed and modified change sets plus
 * file binding create requests in a ResponseSavingState. Complete then saves the bindings first
 * and the responses second. Save stops there, while Send also asks the server to send the same
 * response ids. Failures that aren't already IExceptionForDisplay are logged and rethrown as
 * ForDisplayException, with a resource message for the step that failed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.TransmittalTypes;

using BRIRIBEX.Model.Enum;
using BTSTypes;
using static BTSTypes.Operations;

using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

using Bentley.Deliverables.Gateway.Helpers;

namespace Bentley.Deliverables.Gateway
{
    public class ResponseProcessor
    {
        ILogContext m_logScope;
        PackageId m_transmittalUri;
        IFileProgress m_progress;
        private readonly ILogger m_logger;
        private ITransmittalLibrary m_server;

        /// <summary>
        /// The logger is resolved from the global service provider; GetRequiredService throws if
        /// ILogger&lt;ResponseProcessor&gt; isn't registered.
        /// </summary>
        public ResponseProcessor(ITransmittalLibrary server, ILogContext logScope, PackageId transmittalUri, IFileProgress progress)
        {
            m_logger = Common.DependencyInjection.ServiceProviderInstance.Instance.GetRequiredService<ILogger<ResponseProcessor>>();

            m_server = server;
            m_logScope = logScope;
            m_transmittalUri = transmittalUri;
            m_progress = progress;
        }

        internal void Save(PWDocResponse[] responses, ForwardedResponseCommitment[] forwardedResponseCommitments)
        {
            SaveSubmittalResponses(responses, forwardedResponseCommitments);
        }

        internal IEnumerable<IncomingPackageItemResponse> Send(PWDocResponse[] responses, ForwardedResponseCommitment[] forwardedResponseCommitments)
        {
            // Responses are saved before sending, so if saving throws, SendResponses is never
            // called.
            SaveSubmittalResponses(responses, forwardedResponseCommitments);
            m_logScope.Log("Client.Operations.SendResponses ({0})", m_transmittalUri);
            // Only the response ids go to SendResponses; their content was already stored by the
            // save above.
            return m_server.Operations.SendResponses(m_transmittalUri.BentleyConnectKey, m_transmittalUri.Id, responses.Select(r => r.ResponseId), null);
        }

        private void SaveSubmittalResponses(PWDocResponse[] responses, ForwardedResponseCommitment[] forwardedResponseCommitments)
        {
            ResponseSavingState prepared;
            // Display-ready exceptions pass through unchanged, while any other failure while
            // preparing or uploading is logged and wrapped with the upload error message.
            try
            {
                prepared = PrepareResponse(responses);
            }
            catch (Exception e) when (!(e is IExceptionForDisplay))
            {
                m_logger.LogError(e, "Error in {FunctionName}", "PrepareResponse");
                throw new ForDisplayException(Resources.SaveResponsesUploadError, e);
            }

            Complete(prepared, forwardedResponseCommitments);
        }

        private ResponseSavingState PrepareResponse(PWDocResponse[] responses)
        {
            // The datasource and temp upload path are created on the first ProjectWise attachment
            // and shared by all later ones; UploadAttachment receives the path by ref and may set
            // it, and the folder is deleted once after the loop.
            ProjectWise.Datasource datasource = null;
            string tempUploadPath = null;
            var state = new ResponseSavingState();
            foreach (var response in responses)
            {
                foreach (var attachment in response.Attachments)
                {
                    // Existing attachments are already on the response and produce no change set.
                    if (attachment.State == PWAttachmentState.Existing)
                        continue;

                    if (attachment.State == PWAttachmentState.Added)
                    {
                        // A ProjectWise attachment is uploaded and also gets a binding create
                        // request that links the new file instance to its ProjectWise Guid and
                        // sequence number; Complete saves these bindings before the responses.
                        if (attachment.PWAttachmentGuid != Guid.Empty)
                        {
                            if (datasource == null)
                            {
                                datasource = m_server.GetActiveProjectWiseDatasource();
                            }
                            var fileInstanceId = FileUploader.UploadAttachment(m_logScope, m_server, m_transmittalUri.BentleyConnectKey, datasource, attachment.PWAttachmentGuid, 209715200, m_progress, ref tempUploadPath);
                            attachment.FileInstanceId = fileInstanceId;
                            state.FileBindingRequest.AddCreateRequest(fileInstanceId, attachment.PWAttachmentGuid.ToString(), FileSourceType.ProjectWiseExternal, true, attachment.PwSequenceNo);
                        }
                        else if (attachment.FileInstanceId == Guid.Empty)
                        {
                            // A local file with no instance id yet is uploaded by its path,
                            // blocking on the async call; an Added attachment that already has a
                            // FileInstanceId skips the upload and reuses that id.
                            var fileInstanceId = FileUploader.UploadFileAsync(m_logScope, m_server, m_transmittalUri.BentleyConnectKey, Path.GetFileName(attachment.UploadedPath), attachment.UploadedPath, 104857600, m_progress, System.Threading.CancellationToken.None).ConfigureAwait(false).GetAwaiter().GetResult();
                            attachment.FileInstanceId = fileInstanceId;
                        }
                        // Added change sets carry the file instance id, while removed ones below
                        // carry the attachment's FileId.
                        var a = new ResponseChangeSet()
                        {
                            Id = response.ResponseId,
                            Attachment = attachment.FileInstanceId
                        };
                        state.Added.Add(a);

                    }
                    else if (attachment.State == PWAttachmentState.Removed)
                    {
                        var a = new ResponseChangeSet()
                        {
                            Id = response.ResponseId,
                            Attachment = attachment.FileId,
                        };
                        state.Removed.Add(a);
                    }
                }
                // Comment and response type are sent only for a response without a ResponseDate; a
                // dated response contributes only its attachment changes.
                if (response.ResponseDate == null)
                {
                    var c = new ResponseChangeSet()
                    {
                        Id = response.ResponseId,
                        Comment = response.Comment,
                        ResponseTypeId = response.Response.Id
                    };
                    state.Modified.Add(c);
                }
            }
            // Deletes the shared temp folder after the uploads; a deletion failure is logged and
            // not rethrown, so it doesn't fail the save.
            CleanupTempPath(tempUploadPath);
            return state;
        }

        private void CleanupTempPath(string tempPath)
        {
            try
            {
                if (!string.IsNullOrEmpty(tempPath))
                {
                    Directory.Delete(tempPath, true);
                }
            }
            catch (SystemException e)
            {
                m_logger.LogError(e, "Error when deleting directory {Path}", tempPath);
            }
        }

        private void Complete(ResponseSavingState state, ForwardedResponseCommitment[] forwardedResponseCommitments)
        {
            // With no change sets there are no server calls at all, even when
            // forwardedResponseCommitments is non-empty.
            if (!state.Added.Any() && !state.Modified.Any() && !state.Removed.Any())
                return;

            // Bindings are saved only when ProjectWise attachments were uploaded; a binding
            // failure stops before SaveResponses and surfaces the binding error message.
            if (state.FileBindingRequest.CreateRequests.Count > 0)
            {
                try
                {
                    m_logScope.Log("Client.Operations.SaveFileBindings ({0}, {1})", m_transmittalUri.BentleyConnectKey, state.FileBindingRequest.CreateRequests.Count);
                    m_server.Operations.SaveFileBindings(m_transmittalUri.BentleyConnectKey, state.FileBindingRequest, null);
                }
                catch (Exception e) when (!(e is IExceptionForDisplay))
                {
                    m_logger.LogError(e, "Error in Operations.SaveFileBindings");
                    throw new ForDisplayException(Resources.SaveResponsesBindingError, e);
                }
            }

            m_logScope.Log("Client.Operations.SaveResponses ({0})", m_transmittalUri);
            try
            {
                // All three change set lists and the forwarded commitments go to the server in a
                // single call.
                m_server.Operations.SaveResponses(
                    m_transmittalUri.BentleyConnectKey,
                    m_transmittalUri.Id,
                    state.Added,
                    state.Removed,
                    state.Modified,
                    forwardedResponseCommitments,
                    null);
            }
            catch (Exception e) when (!(e is IExceptionForDisplay))
            {
                m_logger.LogError(e, "Error in Operations.SaveResponses");
                throw new ForDisplayException(Resources.SaveResponsesError, e);
            }
        }
    }

    /// <summary>
    /// Holds what PrepareResponse gathers for Complete; each list starts empty and is filled in the
    /// order the responses and attachments are visited.
    /// </summary>
    class ResponseSavingState
    {
        internal List<ResponseChangeSet> Added { get; } = new List<ResponseChangeSet>();
        internal List<ResponseChangeSet> Modified { get; } = new List<ResponseChangeSet>();
        internal List<ResponseChangeSet> Removed { get; } = new List<ResponseChangeSet>();
        internal SaveFileBindingsRequest FileBindingRequest { get; } = new SaveFileBindingsRequest();
    }
}
