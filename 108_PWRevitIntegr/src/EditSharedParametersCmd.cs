namespace PWRevitIntegr
{
  /// <summary>
  /// Command Edit Shared Parameters
  /// </summary>
  public class EditSharedParametersCmd : CommandBase
  {
    #region Public constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public EditSharedParametersCmd()
      : base(33748, "ID_FILE_EXTERNAL_PARAMETERS")
    {
    }

    #endregion
  }
}
