/*
 * Forwards Revit application startup and shutdown to the RevitPlugin singleton.
 */
#region Using directives


using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;

#endregion

namespace PWRevitIntegr
{
    #region RevitApp
    /// <summary>
    /// Application entry point
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    
    public partial class RevitApp : IExternalApplication
    {
 
        /// <summary>
        /// Reading Instance creates the singleton if needed. Shutdown is skipped only when creation
        /// fails, and the result is Succeeded either way.
        /// </summary>
        public virtual Result OnShutdown(UIControlledApplication pApplication)
        {
            if (RevitPlugin.Instance != null)
            {
                RevitPlugin.Instance.Shutdown();
            }
            return Result.Succeeded;
        }

        /// <summary>
        /// Returns false when the singleton cannot be created; otherwise returns the plugin's own
        /// Initialize result.
        /// </summary>
        private bool Initialize(UIControlledApplication pApplication)
        {
            if (RevitPlugin.Instance == null)
                return false;

            return RevitPlugin.Instance.Initialize(pApplication);
        }   

    }
    #endregion // RevitApp

}
