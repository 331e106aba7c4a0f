/*
 * Turns a task type into display text: six members get spaced wording, and every other value falls
 * back to the enum's own ToString.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class IssueTaskTypeExtensions
    {
        public static string ToCustomString(this IssueTaskType type)
        {
            switch (type)
            {
                case IssueTaskType.DataValidation:
                    return "Data Validation";
                case IssueTaskType.ProcessingExternalFiles:
                    return "Processing External Files";
                case IssueTaskType.CoverLetterGeneration:
                    return "Cover Letter Generation";
                case IssueTaskType.Compression:
                    return "Compression";
                case IssueTaskType.Sending:
                    return "Sending";
                case IssueTaskType.RecipientsValidation:
                    return "Recipients Validation";
                // WaitingForConfirmation and CoverLetterRegeneration land here and return their
                // names without spaces, and an undefined value such as (IssueTaskType)42 returns
                // "42".
                default:
                    return type.ToString();
            }
        }
    }
}
