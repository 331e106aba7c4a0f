/*
 * A single solution type name kept as a string constant.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class ProjectSolutionType
    {
        public const string ProjectWise365 = "ProjectWise365";
    }
}
