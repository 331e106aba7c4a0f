/*
 * Repository kinds numbered 0 to 3; an unset value reads as Unknown.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public enum EbRepositoryType
    {
        Unknown = 0,
        Global,
        Basket,
        Favorites
    }
}
