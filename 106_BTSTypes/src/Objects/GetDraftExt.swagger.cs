/*
 * A response type with no members, so it serializes as an empty JSON object.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using Newtonsoft.Json;

namespace BTSTypes.Objects
{
    public sealed class AddAdditionalReviewersResponse
    {
    }
}
