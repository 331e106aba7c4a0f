/*
 * Links a file to an RFI question by fileId and questionId, either directly or as a request
 * message, adding these creation methods to ICreateGetDeleteClass.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingRFIQuestionFileClass : ICreateGetDeleteClass<OutgoingRFIQuestionFile>
    {
        OutgoingRFIQuestionFile Create(string repositoryId,
            Guid fileId,
            Guid questionId,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingRFIQuestionFile> CreateRequest(string repositoryId,
            Guid fileId,
            Guid questionId);
    }
}
