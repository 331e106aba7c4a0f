/*
 * Numeric ProjectWise document property codes; ProjectWiseFindDocumentsResult casts Name and
 * FileName to uint for its property lookups.
 */
using System.Runtime.CompilerServices;
using System.Security;

using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Exceptions;

#pragma warning disable 1591

namespace Bentley.Deliverables.Storage
{
	public enum ProjectWiseDocumentProperty
	:
	int
{
		VersionNo = 2,
		ItemType = 9,
		Name = 20,
		FileName = 21,
		ItemFlags = 39,
	}
}

#pragma warning restore 1591
