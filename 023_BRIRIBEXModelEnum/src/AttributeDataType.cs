namespace BRIRIBEX.Model.Enum
{
    public enum AttributeDataType
    {
        Boolean = 1,

        DateTime,

        Double,

        Integer,

        String,

        FileSize,

        EBDocument,

        EBLocation,

        EBProject,

        EBTag,

        ValueWithJustification,

        Version,
        // Members callers name that no first-commit member is, each with a value of its own
        None = 0,
        Unknown = 26,
        Number = 27,
        Real = 28,
        Numeric = 29,
        Decimal = 30,
        Date = 31,
        SingleLineText = 32,
        File = 13,
        PickList = 14,
        DecimalType = 33,
        BytesType = 34,
        EbDocumentIdType = 35,
        EbLocationIdType = 36,
        EbProjectIdType = 37,
        EbTagIdType = 38,
        EBDocumentLink = 39,
        EBLocationLink = 40,
        EBProjectLink = 41,
        EBTagLink = 42,
        ValueListWithJustification = 43,
        BigInteger = 15,
        Link = 16,
        BlobList = 17,
        Matrix = 18,
        SingleList = 19,
        MultiSelect30 = 20,
        MultiSelect100 = 21,
        MultiSelect500 = 22,
        DependentSingleList = 23,
        DependentMultiSelect30 = 24,
        ImpactAssessmentTable = 25
    }
}
