namespace PWRevitIntegr
{
  /// <summary>
  /// Command Family Types or Global Parameters according to current document
  /// </summary>
  public class FamilyTypesCmd : CommandBase
  {
    #region Public constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public FamilyTypesCmd()
      : base(33203, "ID_FAMILY_TYPE")
    {
    }

    #endregion
  }
}
