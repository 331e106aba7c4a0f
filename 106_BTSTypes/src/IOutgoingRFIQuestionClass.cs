/*
 * Creates questions on an outgoing RFI, either directly with an optional token or as a token-free
 * request message taking the same question fields.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingRFIQuestionClass : IClass<OutgoingRFIQuestion>
    {
        /// <summary>
        /// text and priority are required, while foundBy and foundDate default to null.
        /// </summary>
        OutgoingRFIQuestion Create(string repositoryId,
            Guid rfiId,
            string text,
            PackageQuestionPriority priority,
            string foundBy = null,
            DateTime? foundDate = null,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingRFIQuestion> CreateRequest(string repositoryId,
            Guid rfiId,
            string text,
            PackageQuestionPriority priority,
            string foundBy = null,
            DateTime? foundDate = null);
    }
}
