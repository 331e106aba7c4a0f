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

        Version
    }
}
