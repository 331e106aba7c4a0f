/*
 * Adds deletion to project participant create, get and update; DeleteRequest returns the untyped
 * ICrudRequestMessage.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectParticipantClass : ICreateGetUpdateClass<ProjectParticipant>
    {
        void Delete(string repositoryId, Guid id, string authenticationToken = null);

        ICrudRequestMessage DeleteRequest(string repositoryId, Guid id);
    }
}
