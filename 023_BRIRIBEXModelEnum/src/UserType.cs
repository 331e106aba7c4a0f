/*
 * Person (1) or System (2) user; 0 names neither.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum UserType : int
    {
        Person = 1,
        System = 2
    }
}
