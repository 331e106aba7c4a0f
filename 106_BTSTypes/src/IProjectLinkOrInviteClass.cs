/*
 * Empty interface over IGetClass for ProjectLinkOrInvite objects.
 */
namespace BTSTypes
{
    public interface IProjectLinkOrInviteClass : IGetClass<ProjectLinkOrInvite>
    {
    }
}
