using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using DocumentStorage;

namespace PWRevitIntegr
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	public class SwitchDMSOFF : IExternalCommand
	{
		/// <summary>
		/// Executes the command.
		/// </summary>
		/// <param name="commandData">
		/// Encapsulates access to Revit Application.
		/// </param>
		/// <param name="message">
		/// Contains message strings with the help of which we can control
		/// the result of the command execution.
		/// </param>
		/// <param name="elements">
		/// Contains elements to be displayed in case of failure or cancellation.
		/// </param>
		/// <returns>
		/// Result of the command execution.
		/// </returns>
		public virtual Result Execute(ExternalCommandData pCommandData, ref string pMessage, ElementSet pElements)
		{
			Logger.WriteTrace("CMD STARTED: SwitchDMSOFF");
			
			if (RevitPlugin.Instance.CommandInProgress)
			{
				Logger.WriteTrace("CMD ENDED: SwitchDMSOFF");
                return Result.Succeeded;
			}
			RevitPlugin.Instance.CommandInProgress = true;
			
            if (!DocStorage.Instance.GeneralDMSOFF)
            {
                DocStorage.Instance.Uninitialize();
                DocStorage.Instance.Initialize();
                DocStorage.Instance.IntegrationEnabled = !DocStorage.Instance.IntegrationEnabled;
               
        		// Update States of menu ctroles
               	RevitPlugin _dummy = RevitPlugin.Instance;
        		RevitUI.UpdateIntegrationState();
            }
            else
            {
            	System.Windows.Forms.MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), LocalizedStrings.GeneralDMSOFFSetError, LocalizedStrings.GeneralDlgTitle,
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
            
            Logger.WriteTrace("CMD ENDED: SwitchDMSOFF");
			RevitPlugin.Instance.CommandInProgress = false;
            return Result.Succeeded;
        }
	}
	
	public class CustomCommandsEnabler: IExternalCommandAvailability
	{
        #region IExternalCommandAvailability Members

        public virtual bool IsCommandAvailable(UIApplication pAppData, CategorySet pCategorySet)
        {
        	return true;
		}
		#endregion
	}

	public class ManageImages : CommandBase
	{
		public ManageImages() : base(33648, "ID_EDIT_RASTER_SYMBOLS")
		{
		}
	}
}
