namespace BRIRIBEX.Model.Enum
{
    public enum ConfidentialPackageAccess
    {
        NotConfidential = 0,
        ConfidentialAccessible,
        ConfidentialNotAccessible,
        // Members callers name that no first-commit member is, each with a value of its own
        Others = 3,
        WithoutDocumentsAccess = 4
    }
}
