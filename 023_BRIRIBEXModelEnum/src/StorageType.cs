namespace BRIRIBEX.Model.Enum
{
    public enum StorageType : int
    {
        Unknown = 0,
        //Integration with ProjectWise Explorer
        DesignIntegration = 1,
        //Integration with AssetWise
        AssetWise = 2,
        //Integration with ProjectShare
        ProjectShare = 3
    }
}
