/*
 * Typed WSGSharp class for OutgoingRFIQuestionFile, built on CreateGetDeleteClass, that attaches a
 * file to a question by their ids. Create runs the inherited Create, while CreateRequest returns a
 * request message from m_client.
 */
using WSGSharp;
using System;

namespace BTSTypes
{
    public class OutgoingRFIQuestionFileClass : CreateGetDeleteClass<OutgoingRFIQuestionFile>, IOutgoingRFIQuestionFileClass
    {
        public OutgoingRFIQuestionFileClass(Client client, string className) : base(client, className)
        {
        }

        public OutgoingRFIQuestionFile Create(string repositoryId, Guid fileId, Guid questionId, string authenticationToken = null)
        {
            // Both links are stubs holding only an Id, so the file and question are referred to by
            // key. The lambda limits the create to those two links.
            return Create(repositoryId, new OutgoingRFIQuestionFile { File = new File { Id = fileId }, Question = new OutgoingRFIQuestion { Id = questionId } }, x => new { x.File, x.Question }, authenticationToken);
        }

        public ICreateRequestMessage<OutgoingRFIQuestionFile> CreateRequest(string repositoryId, Guid fileId, Guid questionId)
        {
            return m_client.CreateRequest(new OutgoingRFIQuestionFile { File = new File { Id = fileId }, Question = new OutgoingRFIQuestion { Id = questionId } }, x => new { x.File, x.Question }, repositoryId);
        }
    }
}
