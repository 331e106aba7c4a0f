/*
 * Integer codes for object class, repository and participant kinds; the object class and
 * repository kinds reserve zero as Unknown.
 */
namespace Bentley.Deliverables.Gateway.Helpers
{
    //from doc_drawing.xml 
    public enum EbObjectClassType
    {
        Unknown = 0,
        Document = 1,
        Tag = 2,
        Location = 3,
        Project = 4,
    }

    public enum EbRepositoryType
    {
        Unknown = 0,
        Global = 1,
        Basket = 2,
        Favorites = 3,
    }

    /// <summary>
    /// No member is zero, so a default-initialized value names no participant kind.
    /// </summary>
    public enum ProjectWiseParticipantType
    {
        Everyone = 1,
        Group = 2,
        UserList = 3,
        User = 4,
    }
}
