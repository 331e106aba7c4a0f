/*
 * Adds to the create-get-delete contract for IncomingRfiQuestionRecipientAnswerFile a create that
 * links an answer id with a file id.
 */
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public interface IIncomingRfiQuestionRecipientAnswerFileClass : ICreateGetDeleteClass<IncomingRfiQuestionRecipientAnswerFile>
    {
        IncomingRfiQuestionRecipientAnswerFile Create(string repositoryId, Guid answerId, Guid fileId, string authenticationToken = null);
        /// <summary>
        /// Returns a request message instead of the created record, and takes no token.
        /// </summary>
        ICreateRequestMessage<IncomingRfiQuestionRecipientAnswerFile> CreateRequest(string repositoryId, Guid answerId, Guid fileId);
    }
}
