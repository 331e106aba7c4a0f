namespace PWRevitIntegr
{
  /// <summary>
  /// Command Project Parameters
  /// </summary>
  public class ProjectParametersCmd : CommandBase
  {
    #region Public constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public ProjectParametersCmd()
      : base(33855, "ID_SETTINGS_PROJECT_PARAMETERS")
    {
    }
    #endregion
  }
}
