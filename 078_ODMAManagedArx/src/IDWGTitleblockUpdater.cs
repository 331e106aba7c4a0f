namespace ODMAManagedArx
{
    public interface IDWGTitleblockUpdater
    {
        /// <summary>
        /// Update DWG titleblocks using the input state information
        /// </summary>
        /// <param name="path">path to DWG</param>
        /// <param name="odmaid">oDOC_GUID version oDOC_VERSION version</param>
        /// <param name="updateType">Use DMS or current drawing state as the source</param>
        bool UpdateTitleblocks(string path, string odmaid, TBUpdateType updateType);
    }

    public enum TBUpdateType
    {
        //read DMS state and update the drawings using it
        UpdateDrawing = 1,
        //read drawing state and update DMS using it
        UpdateDMS = 2
    }
}
