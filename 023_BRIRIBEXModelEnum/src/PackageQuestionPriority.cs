/*
 * Lower number means higher priority: High is 1, Low is 3.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackageQuestionPriority : int
    {
        High = 1,
        Medium = 2,
        Low = 3
    }
}
