using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Globalization;
using System.Threading;

namespace PWRevitIntegr
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    /// <summary>
    /// Command handler for Options command from Central file
    /// dropdown button
    /// </summary>
    public class Options : IExternalCommand
    {
        public Options() { }

        #region IExternalCommand Members

        virtual public Result Execute(ExternalCommandData pCommandData,
            ref string pMessage, ElementSet pElements)
        {
            DocumentStorage.Logger.WriteTrace("CMD STARTED: Options");
            if (RevitPlugin.Instance.CommandInProgress)
            {
                DocumentStorage.Logger.WriteTrace("CMD ENDED: Options");
                return Result.Succeeded;
            }
            // Revit window/dialogs can't be clicked when this dialog is up
            RevitPlugin.Instance.CommandInProgress = true;
            // Set PW UI culture since some Revit dialogs don't do this
            // It is important to restore it back to Thread since
            // otherwise Revit Options language settings don't have effect
            // CurrentUICulture effectively read at the time shown
            // In fact it does also do something with current culture and / or
            // checking culture's existence. After this command localized strings
            // become garbage (native language), so they are cached earlier
            // Execute options dialog from within CB DLL module
            // Dialog behavior relies on the CurrentUICulture property set
            // in this function. Initially it is taken (in current version)
            // for PW docstorage DLL module, so this is override with
            // this function call here
            CultureInfo current = Thread.CurrentThread.CurrentUICulture;
            Thread.CurrentThread.CurrentUICulture = (CultureInfo)DocumentStorage.DocStorage.Instance.PWCulture;
            DocumentStorage.OptionsForm.ShowOptionsDialog();
            Thread.CurrentThread.CurrentUICulture = current;
            DocumentStorage.Logger.WriteTrace("CMD ENDED: Options");
            RevitPlugin.Instance.CommandInProgress = false;
            return Result.Succeeded;
        }

        #endregion
    }
}
