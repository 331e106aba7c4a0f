/*
 * Creates project purposes, either by name alone or with acknowledge, response and confidentiality
 * flags, directly or as a request message.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectPurposeClass : IClass<ProjectPurpose>
    {
        /// <summary>
        /// This short overload leaves all three flags out of the call.
        /// </summary>
        ProjectPurpose Create(string repositoryId,
            string name,
            Guid project,
            string authenticationToken = null);

        ProjectPurpose Create(string repositoryId,
            string name,
            Guid project,
            bool isAcknowledgeRequired,
            bool isResponseRequired,
            bool isConfidential,
            string authenticationToken = null);

        /// <summary>
        /// Only the flagged overload has a request-building counterpart, and it requires all three
        /// flags.
        /// </summary>
        ICreateRequestMessage<ProjectPurpose> CreateRequest(string repositoryId,
            string name,
            Guid project,
            bool isAcknowledgeRequired,
            bool isResponseRequired,
            bool isConfidential);
    }
}
