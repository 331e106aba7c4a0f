namespace PWRevitIntegr
{
  /// <summary>
  /// Command ManageImages
  /// </summary>
  public class ManageImages : CommandBase
  {
    #region Public constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public ManageImages()
      : base(33648, "ID_EDIT_RASTER_SYMBOLS")
    {
    }
    #endregion
  }
}
