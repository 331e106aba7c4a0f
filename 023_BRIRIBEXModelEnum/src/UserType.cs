namespace BRIRIBEX.Model.Enum
{
    public enum UserType : int
    {
        Person = 1,
        System = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        Default = 3,
        CloudSystemUser = 4
    }
}
