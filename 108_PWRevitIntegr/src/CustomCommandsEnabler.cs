namespace PWRevitIntegr
{
  /// <summary>
  /// Optional method to control commands availability
  /// </summary>
  public class CustomCommandsEnabler : Autodesk.Revit.UI.IExternalCommandAvailability
  {
    #region Public methods

    /// <summary>
    /// Returns Always External command available state.
    /// </summary>
    /// <param name="pAppData">Data</param>
    /// <param name="pCategorySet">Category set</param>
    /// <returns>Available state</returns>
    public virtual bool IsCommandAvailable(Autodesk.Revit.UI.UIApplication pAppData, Autodesk.Revit.DB.CategorySet pCategorySet)
    {
      return true;
    }
    #endregion
  }
}
