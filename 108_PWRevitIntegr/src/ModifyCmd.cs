namespace PWRevitIntegr
{
  /// <summary>
  /// Command Modify
  /// </summary>
  public class ModifyCmd : CommandBase
  {
    #region Public constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public ModifyCmd()
      : base(0, "ID_BUTTON_SELECT")
    {
    }
    #endregion

    #region Public methods

    /// <summary>
    /// Executes command
    /// </summary>
    /// <returns>Command execution result</returns>
    public override Autodesk.Revit.UI.Result Execute()
    {
      // do standard command handling
      DoStdCommandHandling();

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
