// Stand-in for the sign-in client's API (Bentley.Connect.Client.API), added by H16: the project details that the
// DMS client's CONNECT integration lists (IProjectInfo.Active; the category, status and stage types of the
// project's array properties). The stand-in's projects are active and carry none of those arrays.
namespace Bentley.Connect.Client.API.V1.Interface
{
    public partial interface IProjectInfo
    {
        bool Active { get; }
    }

    public interface ICategory
    {
        string Name { get; }
    }

    public interface IStatus
    {
        string Description { get; }
    }

    public interface IStage
    {
        string Description { get; }
    }
}

namespace Bentley.Connect.Client.API.V1
{
    public partial class ConnectClientAPI
    {
        partial class ProjectInfo
        {
            public bool Active { get { return true; } }
        }
    }
}
