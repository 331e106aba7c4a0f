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
        File = 13,
        PickList = 14,
        Link = 16,
        BlobList = 17,
        SingleList = 19,
        MultiSelect30 = 20,
        MultiSelect100 = 21,
        MultiSelect500 = 22,
        DependentSingleList = 23,
        DependentMultiSelect30 = 24
    }
}
