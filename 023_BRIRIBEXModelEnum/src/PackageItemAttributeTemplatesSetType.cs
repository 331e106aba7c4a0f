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

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Issuance = TransmittalDocumentPropertyTemplateSet,
        Rfi = RfiPropertyTemplateSet,
        RfiQuestion = 6,
    }
}
