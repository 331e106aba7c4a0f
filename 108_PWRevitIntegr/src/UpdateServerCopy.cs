/*
 * Declares an external command that runs with manual transaction and regeneration modes and holds
 * no state.
 */
using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command UpdateServerCopy
  /// </summary>
  [Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual)]
  [Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
  public class UpdateServerCopy : Autodesk.Revit.UI.IExternalCommand
  {
    #region Public constructors

    /// <summary>
    /// Takes no arguments and does no work when creating the command.
    /// </summary>
    public UpdateServerCopy()
    {
    }
    #endregion
  }
}
