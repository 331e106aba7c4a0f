namespace BRIRIBEX.Model.Enum
{
    public enum PackageItemAttributeTemplatesSetType : int
    {
        Unknown = 0,
        TransmittalDocumentPropertyTemplateSet = 1,
        RfiPropertyTemplateSet = 2,
        RfiRecipientAnswerPropertyTemplateSet = 3,
        CorrPackagePropertyTemplateSet = 4,
        CorrResponsePropertyTemplateSet = 5,
        // Members callers name that no first-commit member is, each with a value of its own
        RfiQuestion = 6
    }
}
