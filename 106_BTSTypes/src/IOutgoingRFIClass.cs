/*
 * Creates an outgoing RFI from a name and a project id, either directly or as a request message
 * without a token.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingRFIClass : IClass<OutgoingRFI>
    {
        OutgoingRFI Create(string repositoryId,
            string name,
            Guid projectId,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingRFI> CreateRequest(string repositoryId,
            string name,
            Guid projectId);
    }
}
