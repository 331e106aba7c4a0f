/*
 * Hooks into the shared command pipeline of the issues presentation layer to tie two commands to
 * the active Revit document. For CreateIssue it fills a new Issue from the current selection:
 * indicator, bounding cube, model title and a subject built from selected names. For ShowInViewer
 * it enables the command only while a UI document is active, switches to the document the issue
 * points to, zooms the active view onto the issue and selects it. Other commands pass through with
 * true.
 */
using System;
using System.Linq;
using System.Windows;
using IssuesResolution.IrsModel;
using IssuesPresentation;
using IssuesProvider.IrsModel;
using PwdiProjectPresentation.Messages;
using Autodesk.Revit.DB;
using IssuesPresentation.Utils;
using CommandIds = IssuesPresentation.CommandIds;

namespace ProjectPlugin.IssuesResolution
{
    public class CommandsObserver : ICommandObserver
    {

        /// <summary>
        /// Installs a new instance as the static ObservableCommand.Observer, replacing any earlier
        /// one.
        /// </summary>
        public static void InitCommandsObserver()
        {
            ObservableCommand.Observer = new CommandsObserver();
        }

        #region ICommandObserver

        public bool? CanExecute(ObservableCommand command, object parameter)
        {
            // Returns true or false, never null; every command other than ShowInViewer is always
            // allowed.
            if (command.CmdId == CommandIds.ShowInViewer)
                return Application.Instance.UIApp.ActiveUIDocument != null;

            return true;
        }

        public void Ended(ObservableCommand command, object parameter)
        {
        }

        public bool InitialiseParameter(ObservableCommand command, object parameter)
        {
            // Only CreateIssue is handled; any other command, or a successful fill, returns true,
            // while a missing Issue, document or indicator returns false.
            if (command.CmdId == CommandIds.CreateIssue)
            {
                var issue = parameter as Issue;
                if (null == issue)
                    return false;

                if (Application.Instance.UIApp.ActiveUIDocument == null)
                    return false;

                Cube cube = Cube.NotSet;
                // The cube is passed by ref so the selection call can supply a bounding box
                // alongside the indicator.
                var indicator = Application.Instance.UIApp.ActiveUIDocument.GetSelectionAsIndicator(ref cube);

                if (null == indicator)
                    return false;

                if (String.IsNullOrEmpty(indicator.PwdiProject) || String.IsNullOrEmpty(indicator.ProjectItemRepositoryId))
                {
                    PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.CurrentDocumentIsNotIncludedInProjectContinue,
                        LocalizedStrings.Couldnotcreateissue, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                //check if multiple selection was not used
                if (indicator.ElementId.Count > 1)
                {
                    PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.CannotCreateIssueIfMultipleObjectsSelected,
                        LocalizedStrings.Couldnotcreateissue, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                // The indicator is set only after both checks pass, so a rejected selection leaves
                // the Issue untouched; the cube overwrites the issue's only when one was produced.
                issue.SetIndicator(indicator);

                if (!cube.Equals(Cube.NotSet))
                    issue.Cube = cube;

                issue.ModelName = Application.Instance.UIApp.ActiveUIDocument.Document.Title;
                var selNames = Application.Instance.UIApp.ActiveUIDocument.GetSelectionAsNames(); ;
                // The subject joins at most the first five names with commas, e.g. Wall, Door,
                // Window gives "Wall,Door,Window"; with no names the subject is left as it was.
                if (selNames.Any())
                    issue.Subject = selNames.Take(5).Aggregate((a, b) => a + "," + b); ;
            }

            return true;
        }

        public bool WillStart(ObservableCommand command, object parameter)
        {
            // Only ShowInViewer with an IssueViewModel parameter does any work here; other cases
            // fall through to true.
            if (command.CmdId == CommandIds.ShowInViewer)
            {
                var finding = parameter as IssueViewModel;
                if (null != finding)
                {
                    var indicator = finding.Issue.GetIndicator();

                    var isRevitIndicator = indicator is RevitIssueIndicator;

                    if (isRevitIndicator)
                    {
                        //need to switch to target document                                                        
                        //Exception can be thrown if the document containig the issue is closed
                        //but loaded into the RAC model tree. In this case we need to notify a user
                        if (!finding.Issue.SwitchToDocumentByRevitIndicator(true))
                        {
                            // On a failed switch the user is told and the method ends without
                            // zooming.
                            PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(
                                LocalizedStrings.CommandsObserver_WillStart_Cannot_switch_to_the_target_document,
                                LocalizedStrings.CommandsObserver_WillStart_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                            return true;
                        }
                    }
                    else
                    {
                        // Non-Revit indicators switch through the project, and only when a project
                        // document is loaded.
                        if(Application.Instance.ProjectDocument != null) 
                            finding.Issue.SwitchToDocumentByNavigatorIndicator(Application.Instance.ProjectDocument.Project);
                    }

                    var view = Application.Instance.UIApp.ActiveUIDocument.GetActiveUIView();
                    // Without an active view nothing can be zoomed; this is the only path that
                    // returns false.
                    if (null == view)
                        return false;

                    var cube = Application.Instance.UIApp.ActiveUIDocument.GetCubeFromIndicator(finding.Issue);
                    // A cube derived from the indicator takes precedence: zoom to its min and max,
                    // select the indicated elements, and stop.
                    if (!cube.Equals(Cube.NotSet))
                    {
                        view.ZoomAndCenterRectangle(cube.Min.ToXYZ(), cube.Max.ToXYZ());
                        Application.Instance.UIApp.ActiveUIDocument.SelectByIndicator(indicator);

                        return true;
                    }

                    // With no cube, only non-Revit indicators fall back to the issue's stored
                    // min/max points; a Revit indicator without a cube ends with no zoom.
                    if (!isRevitIndicator)
                    {
                        var mp = finding.Issue.MinPoint.ToXYZ();
                        var Mp = finding.Issue.MaxPoint.ToXYZ();
                        try
                        {
                            view.ZoomAndCenterRectangle(mp, Mp);
                            Application.Instance.UIApp.ActiveUIDocument.SelectByIndicator(indicator);
                        }
                        catch
                        {
                            // Any exception from zooming or selecting becomes an error message
                            // instead of propagating.
                            PwdiProjectPresentation.Messages.Ump.Provider.MsgBox
                                (
                                    LocalizedStrings.CommandsObserver_WillStart_Cannot_zoom_into_the_selected_area_,
                                    LocalizedStrings.CommandsObserver_WillStart_Error, MessageBoxButton.OK,
                                    MessageBoxImage.Error);
                        }

                    }

                }
            }
            return true;
        }

        #endregion
    }
}
