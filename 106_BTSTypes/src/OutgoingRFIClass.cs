/*
 * Typed WSGSharp class for OutgoingRFI that builds a new RFI from a name and a project id. Create
 * sends it through the inherited Create, while CreateRequest only builds a request message through
 * m_client.
 */
using System;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class OutgoingRFIClass : Class<OutgoingRFI>, IOutgoingRFIClass
    {
        public OutgoingRFIClass(Client client, string className) : base(client, className)
        {
        }

        public OutgoingRFI Create(string repositoryId, string name, Guid projectId, string authenticationToken = null)
        {
            // The lambda limits the create to Name and Project.
            return Create(repositoryId, new OutgoingRFI { Name = name, Project = new Project { Id = projectId } }, x => new { x.Name, x.Project }, authenticationToken);
        }

        public ICreateRequestMessage<OutgoingRFI> CreateRequest(string repositoryId, string name, Guid projectId)
        {
            return m_client.CreateRequest(new OutgoingRFI { Name = name, Project = new Project { Id = projectId } }, x => new { x.Name, x.Project }, repositoryId);
        }
    }
}
