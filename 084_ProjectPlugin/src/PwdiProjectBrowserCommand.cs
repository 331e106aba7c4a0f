/*
 * Revit external command with two roles. ExecuteInCommandContext stores a delegate in a static
 * field and triggers this same command by its Id through ExternalCommandHelper. Execute then runs
 * that delegate inside the command, saves its result and clears the field. Without a pending
 * delegate, Execute toggles the project browser. That means the dockable pane when a document is
 * open, and the standalone ProjectBrowser window otherwise. The static fields are shared, so one
 * pending action can be handled at a time.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProjectPresentation;
using System;
using System.Windows;

namespace ProjectPlugin
{
    [Regeneration( RegenerationOption.Manual ), Journaling( JournalingMode.NoCommandData ), Transaction( TransactionMode.Manual )]
    public class PwdiProjectBrowserCommand : IExternalCommand
    {
        /// <summary>
        /// Для систем, в которых поддерживается выполнение кода только из команды. Выполняется при вызове PwdiProjectBrowserCommand.
        /// </summary>
        public delegate bool ActionToExecuteInCommand();

        /// <summary>
        /// Для систем, в которых поддерживается выполнение кода только из команды. Выполняется при вызове PwdiProjectBrowserCommand.
        /// </summary>
        public delegate bool ActionToExecuteInCommandEx( ExternalCommandData commandData, ref string message, ElementSet elements );

        /// <summary>
        /// Execute checks Action before ActionEx, so if both were set, only Action would run on
        /// that call.
        /// </summary>
        private static ActionToExecuteInCommand Action;

        private static ActionToExecuteInCommandEx ActionEx;

        /// <summary>
        /// Not reset between calls; ExecuteInCommandContext returns whatever value it holds once
        /// the command call returns.
        /// </summary>
        private static bool ActionResult;

        /// <summary>
        /// Command id passed to executeExternalCommand; it embeds localized strings, so its value
        /// varies with the UI language.
        /// </summary>
        public static string Id
        { get { return "CustomCtrl_%PWRevitIntegr_ID%" + LocalizedStrings.ProjectWise + "%" + LocalizedStrings.Project; } }

        public Result Execute( ExternalCommandData commandData, ref string message, ElementSet elements )
        {
            using ( new ScopesLogger() )
            {
                if ( Action != null )
                {
                    // The delegate is cleared after running, so a later plain invocation toggles
                    // the browser instead of repeating the action.
                    ActionResult = Action.Invoke();
                    Action = null;
                    return Result.Succeeded;
                }
                else if ( ActionEx != null )
                {
                    // The extended variant receives the command's own data, message and element
                    // set.
                    ActionResult = ActionEx.Invoke( commandData, ref message, elements );
                    ActionEx = null;
                    return Result.Succeeded;
                }

                if ( Application.Instance.UIApp.ActiveUIDocument != null )
                {
                    var pane = Application.Instance.UIApp.GetDockablePane( Application.Instance.PwdiProjectBrowserId );
                    if ( pane.IsShown() )
                        pane.Hide();
                    else
                    {
                        pane.Show();
                        Application.Instance.SetupPanels();
                    }
                }
                else
                {
                    // No document open: the standalone browser window is toggled instead of the
                    // dockable pane.
                    if ( Application.Instance.ProjectBrowser.Visibility == Visibility.Visible )
                        Application.Instance.ProjectBrowser.HideWindow();
                    else
                        Application.Instance.ProjectBrowser.Show( Application.Instance.ProjectViewModel );
                }

                return Result.Succeeded;
            }
        }

        public static bool ExecuteInCommandContext( ActionToExecuteInCommand action )
        {
            using ( new ScopesLogger() )
            {
                // Stores the delegate and triggers the command by Id. The delegate is then cleared
                // whether or not Execute consumed it, and ActionResult is returned.
                Action = action;
                // ReSharper disable AssignNullToNotNullAttribute
                UIFrameworkServices.ExternalCommandHelper.executeExternalCommand( Id ); //Вызываем команду.
                // ReSharper restore AssignNullToNotNullAttribute
                Action = null;
                return ActionResult;
            }
        }

        public static bool ExecuteInCommandContext( ActionToExecuteInCommandEx action )
        {
            using ( new ScopesLogger() )
            {
                // Same sequence as the other overload, but it goes through ActionEx, so the
                // delegate also gets the command's arguments.
                ActionEx = action;
                // ReSharper disable AssignNullToNotNullAttribute
                UIFrameworkServices.ExternalCommandHelper.executeExternalCommand( Id ); //Вызываем команду.
                // ReSharper restore AssignNullToNotNullAttribute
                ActionEx = null;
                return ActionResult;
            }
        }
    }

    /// <summary>
    /// A class that implements IExternalCommandAvailability.
    /// </summary>
    public class PwdiProjectBrowserCommandAvailability : IExternalCommandAvailability
    {
        /// <summary>
        /// Always available, even with no document open, which lets Execute show the standalone
        /// browser window.
        /// </summary>
        public bool IsCommandAvailable( UIApplication a, CategorySet b )
        {
            return true;
        }
    }
}
