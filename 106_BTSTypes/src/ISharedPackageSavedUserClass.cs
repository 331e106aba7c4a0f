/*
 * Specializes IGetClass to SharedPackageSavedUser without adding members.
 */
namespace BTSTypes
{
    public interface ISharedPackageSavedUserClass : IGetClass<SharedPackageSavedUser>
    {
    }
}
