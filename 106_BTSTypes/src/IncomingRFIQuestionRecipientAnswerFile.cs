/*
 * Joins one File to one recipient answer. Its wrapper, derived from CreateGetDeleteClass, adds two
 * helpers that build the join from bare Guids. Both helpers construct stub File and answer objects
 * that carry only an Id, and they name the File and Answer properties in a projection for the
 * call.
 */
using System;
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRfiQuestionRecipientAnswerFile : BtsEntity
    {
        [RelatedClass("File_IncRFIQstnRcpntAnswrFls", "File", Direction.One)]
        public File File { get; set; }
        [RelatedClass("IncRFIQstnRcpntAnswr_IncRFIQstnRcpntAnswrFls", "IncRFIQstnRcpntAnswr", Direction.One)]
        public IncomingRfiQuestionRecipientAnswer Answer { get; set; }
    }

    public class IncomingRfiQuestionRecipientAnswerFileClass : CreateGetDeleteClass<IncomingRfiQuestionRecipientAnswerFile>, IIncomingRfiQuestionRecipientAnswerFileClass
    {
        public IncomingRfiQuestionRecipientAnswerFileClass(Client client, string className)
            : base(client, className)
        { }

        /// <summary>
        /// Passes repositoryId first and the optional token last to the base Create, and returns
        /// whatever the base returns.
        /// </summary>
        public IncomingRfiQuestionRecipientAnswerFile Create(string repositoryId, Guid answerId, Guid fileId, string authenticationToken = null)
        {
            return base.Create(repositoryId, new IncomingRfiQuestionRecipientAnswerFile { File = new File { Id = fileId }, Answer = new IncomingRfiQuestionRecipientAnswer { Id = answerId } }, x => new { x.File, x.Answer }, authenticationToken);
        }

        /// <summary>
        /// Builds the same stub entity and projection as Create, but hands them to the inherited
        /// m_client with repositoryId as the last argument. It returns a request message instead of
        /// an entity, and passes no token.
        /// </summary>
        public ICreateRequestMessage<IncomingRfiQuestionRecipientAnswerFile> CreateRequest(string repositoryId, Guid answerId, Guid fileId)
        {
            return m_client.CreateRequest(new IncomingRfiQuestionRecipientAnswerFile { File = new File { Id = fileId }, Answer = new IncomingRfiQuestionRecipientAnswer { Id = answerId } }, x => new { x.File, x.Answer }, repositoryId);
        }
    }
}
