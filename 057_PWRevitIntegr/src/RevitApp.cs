/*
 * Entry point that Revit loads as an external application, which hands both startup and shutdown
 * to the RevitPlugin singleton. OnStartup reports Failed, with a trace message, in three cases:
 * the singleton cannot be created, its Initialize returns false, or an exception escapes.
 * OnShutdown always reports Succeeded.
 */
using System;


using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace PWRevitIntegr
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class RevitApp : IExternalApplication
    {
        public Result OnStartup(UIControlledApplication pApplication)
        {
            try
            {
                if (!Initialize(pApplication))
                {
                    System.Diagnostics.Trace.WriteLine("PW Revit application init failed");
                    return Result.Failed;
                }
                
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("PW Revit application can't be loaded:" + ex.Message);
                return Result.Failed;
            }

            return Result.Succeeded;
        }

        public Result OnShutdown(UIControlledApplication pApplication)
        {
            // Reading Instance builds the singleton if it does not exist yet, so null here means
            // the constructor threw, and Shutdown is skipped.
            if (null != RevitPlugin.Instance)
            {
                RevitPlugin.Instance.Shutdown(pApplication);
            }

            return Result.Succeeded;
        }

        private bool Initialize(UIControlledApplication pApplication)
        {
            // A null Instance means the plugin constructor threw, so startup fails without calling
            // Initialize.
            if (null == RevitPlugin.Instance)
            {
                return false;
            }

            return RevitPlugin.Instance.Initialize(pApplication);
        }
    }
}
