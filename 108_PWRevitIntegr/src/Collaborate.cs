using System;
using System.IO;
using System.Windows.Forms;

namespace PWRevitIntegr
{
  /// <summary>
  /// Command Collaborate
  /// </summary>
  public class Collaborate : CommandBase
  {
    #region Public constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public Collaborate()
      : base(54057, "ID_COLLABORATE")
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
      // check whether current file has been saved

      Autodesk.Revit.DB.Document currentDoc = Utils.GetCurrentDocument();
      if (null != currentDoc)
      {
        if ((true == String.IsNullOrEmpty(currentDoc.PathName)) || (false == File.Exists(currentDoc.PathName)))
        {
          Autodesk.Revit.UI.TaskDialog dialog = new Autodesk.Revit.UI.TaskDialog(DS.LocalizedStrings.Collaborate_FileNotSavedTitle);
          dialog.MainInstruction = DS.LocalizedStrings.Collaborate_FileNotSavedMsg;
          dialog.TitleAutoPrefix = false;
          dialog.AddCommandLink(Autodesk.Revit.UI.TaskDialogCommandLinkId.CommandLink1, DS.LocalizedStrings.Collaborate_SaveAndContinueBtn);
          dialog.AddCommandLink(Autodesk.Revit.UI.TaskDialogCommandLinkId.CommandLink2, DS.LocalizedStrings.Collaborate_DontSaveBtn);
          // if user decides not to save we cancel further collaborate steps
          if (Autodesk.Revit.UI.TaskDialogResult.CommandLink2 == dialog.Show())
          {
            return Autodesk.Revit.UI.Result.Succeeded;
          }

          // invoke Save As to enforce user to save file
          SaveAs saveAsCmd = new SaveAs(57604, "ID_REVIT_FILE_SAVE_AS");
          if (Autodesk.Revit.UI.Result.Succeeded != saveAsCmd.Execute())
          {
            // save as failed
            return Autodesk.Revit.UI.Result.Failed;
          }

          // check whether user saved the file properly
          if ((true == String.IsNullOrEmpty(currentDoc.PathName)) || (false == File.Exists(currentDoc.PathName)))
          {
            // user made Cancel
            return Autodesk.Revit.UI.Result.Succeeded;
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
