namespace BRIRIBEX.Model.Enum
{
    public enum ConfidentialPackageAccess
    {
        NotConfidential = 0,
        ConfidentialAccessible,
        ConfidentialNotAccessible,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Others = ConfidentialNotAccessible,
        WithoutDocumentsAccess = ConfidentialNotAccessible,
    }
}
