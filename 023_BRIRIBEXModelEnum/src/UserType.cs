namespace BRIRIBEX.Model.Enum
{
    public enum UserType : int
    {
        Person = 1,
        System = 2,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Default = Person,
        CloudSystemUser = System,
    }
}
