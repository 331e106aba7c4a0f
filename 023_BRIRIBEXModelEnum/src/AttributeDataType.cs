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

        // names that the transmittal service client (BTSTypes) uses
        None = 0,
        Unknown = None,
        Number = Integer,
        Real = Double,
        Numeric = Double,
        Decimal = Double,
        Bool = Boolean,
        Date = DateTime,
        SingleLineText = String,
        File = 13,
        PickList = 14,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        BooleanType = Boolean,
        DateTimeType = DateTime,
        DecimalType = Double,
        IntegerType = Integer,
        StringType = String,
        STRING = String,
        BytesType = FileSize,
        EbDocumentIdType = EBDocument,
        EbLocationIdType = EBLocation,
        EbProjectIdType = EBProject,
        EbTagIdType = EBTag,
        EBDocumentLink = EBDocument,
        EBLocationLink = EBLocation,
        EBProjectLink = EBProject,
        EBTagLink = EBTag,
        ValueListWithJustification = ValueWithJustification,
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
        ImpactAssessmentTable = 25,
    }
}
