/*
 * Describes a displayable document by its own and its project's identifiers.
 */
using System;

namespace Bentley.Deliverables.Common
{
    interface IDocumentForDisplay
    {
        Guid Id { get; }

        Guid ProjectId { get; }
    }
}
