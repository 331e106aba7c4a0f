/*
 * String codes of one or two letters, held as constants rather than as enum members.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class DxMResponseType
    {
        public const string Review = "R";
        public const string Inform = "I";
        public const string Acknowledge = "A";
        public const string AdditionalReview = "AR";
    }
}
