using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command Edit Group
  /// </summary>
  public partial class EditGroupCmd : CommandBase
  {
    #region Public constructors


    #endregion

    #region Public methods

    /// <summary>
    /// Executes command
    /// </summary>
    /// <returns>Command execution result</returns>
    public override Autodesk.Revit.UI.Result Execute()
    {
      DS.DsDocument dsDoc = Utils.GetActiveDsDocument();
      if (null == dsDoc)
      {
        DS.Logger.WriteTrace("Current document is not managed, so command will not be integrated");

        DoStdCommandHandling();
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      if (DS.DocType.LocalCopy != dsDoc.DocType)
      {
        DS.Logger.WriteTrace("Current document is not a local copy, so command will not be integrated");

        DoStdCommandHandling();
        return Autodesk.Revit.UI.Result.Succeeded;
      }

      // check whether target elements for group edit are owned by current user

      // collect selected elements
      Autodesk.Revit.DB.ElementSet selElementSet = new Autodesk.Revit.DB.ElementSet();
      foreach (Autodesk.Revit.DB.ElementId elementId in RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Selection.GetElementIds())
      {
        selElementSet.Insert(RevitPlugin.Instance.GetUIApplication().ActiveUIDocument.Document.GetElement(elementId));
      }

      if (null != selElementSet)
      {
        foreach (Autodesk.Revit.DB.Element element in selElementSet)
        {
          if (typeof(Autodesk.Revit.DB.Group) == element.GetType())
          {
            // check whether the group is owned by current user
            if (!(Utils.IsElementOwnedByCurrentUser(element)))
            {
              // display warning message
              if (System.Windows.Forms.DialogResult.Yes != System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.GroupNotEditableWarning, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
              {
                return Autodesk.Revit.UI.Result.Succeeded;
              }
              break;
            }
          }
        }
      }

      // do standard command handling
      DoStdCommandHandling();

      return Autodesk.Revit.UI.Result.Succeeded;
    }
    #endregion
  }
}
