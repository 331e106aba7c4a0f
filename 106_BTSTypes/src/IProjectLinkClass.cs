/*
 * Binds IClass to ProjectLink with no further members.
 */
namespace BTSTypes
{
    public interface IProjectLinkClass : IClass<ProjectLink>
    {
    }
}
