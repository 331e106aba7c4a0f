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
        PickList = 14
    }
}
