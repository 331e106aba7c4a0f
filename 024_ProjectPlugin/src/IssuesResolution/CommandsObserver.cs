/*
 * Observer for the issues presentation commands, installed as the global observer by
 * InitCommandsObserver. For issue creation it fills the new issue from the active Revit selection:
 * indicator, bounding cube, model title and up to five element names. It refuses to create the
 * issue when there is no document or indicator, or the document is not linked to a project. For
 * locate-in-application it switches to the issue's document or view, then zooms to the stored
 * cube. For issues not made in Revit it falls back to the issue's min and max points, and it
 * selects the indicated elements. Each step wraps the issue's instance data afresh through
 * AsIssueData.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.UI;
using IssuesPresentation;
using IssuesPresentation.Utils;
using Autodesk.Revit.DB;
using IssuesProvider.IrsModel;
using IRS = ProjectWise.Integrations.Common.IRS;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.IssuesResolution
{
    public class CommandsObserver : ICommandObserver
    {
        /// <summary>
        /// The issues presentation's issue seen as the IRS issue data that the Revit issue helpers read and write
        /// (one and the same instance properties).
        /// </summary>
        private static IRS.IssueData AsIssueData(Issue issue) =>
            new IRS.Instance { className = issue.Instance.className, schemaName = issue.Instance.schemaName, instanceId = issue.Instance.instanceId, properties = issue.Instance.properties }.AsIssue();

        /// <summary>
        /// Has to run before commands execute, because commands consult whatever
        /// ObservableCommand.Observer holds.
        /// </summary>
        public static void InitCommandsObserver()
        {
            ObservableCommand.Observer = new CommandsObserver();  
        }

        public bool? CanExecute(ObservableCommand command, object parameter)
        {
            // Locate is enabled only while Revit has an active document; every other command is
            // enabled, and null is never returned here.
            if (command.CmdId == CommandIds.LocateInApplication)
                return null != Application.Instance.UIApp.ActiveUIDocument;
            return true;
        }

        /// <summary>
        /// No work is needed once a command ends.
        /// </summary>
        public void Ended(ObservableCommand command, object parameter)
        {
        }

        /// <summary>
        /// Returns whether the command can start execute.
        /// </summary>
        /// <param name="command">The command</param>
        /// <param name="parameter">The command's parameter</param>
        public bool InitialiseParameter(ObservableCommand command, object parameter)
        {           
            if (command.CmdId == CommandIds.CreateIssue)
            {
                Issue iss = parameter as Issue;
                // Returning false stops the command from starting, as do the checks below.
                if (null == iss) return false;

                if (null == Application.Instance.UIApp.ActiveUIDocument) return false;
                // Starts as NotSet and is passed by reference; it is copied onto the issue only if
                // the selection call changed it.
                IRS.Cube cube = IRS.Cube.NotSet;
                RevitIssueIndicator indicator = Application.Instance.UIApp.ActiveUIDocument.GetSelectionAsIndicator(ref cube);
                if (null == indicator) return false;
                
                // Both the project and the repository id must be present; otherwise the user is
                // told and creation is refused.
                if (string.IsNullOrEmpty(indicator.PwdiProject) || string.IsNullOrEmpty(indicator.ProjectItemRepositoryId))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.CurrentDocumentIsNotIncludedInProjectContinue,
                        LocalizedStrings.Couldnotcreateissue, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                AsIssueData(iss).SetIndicator(indicator);

                if (!cube.Equals(IRS.Cube.NotSet)) AsIssueData(iss).Cube = cube;
                iss.ModelName = Application.Instance.UIApp.ActiveUIDocument.Document.Title;
                //In case of Revit, get name of elements selected in current active document.
                List<string> names = (Application.Instance.UIApp.ActiveUIDocument.GetSelectionAsNames());
                // Joins at most five names, so a selection A, B, C, D, E, F gives the subject
                // "A,B,C,D,E". With nothing selected the subject is left as it was.
                if (names.Any()) iss.Subject = names.Take(5).Aggregate((a, b) => a + "," + b);
            }
            return true;   
        }

        /// <summary>
        /// Returns whether the command can start execute.
        /// </summary>
        /// <param name="command">The command</param>
        /// <param name="parameter">The command's parameter</param>
        public bool WillStart(ObservableCommand command, object parameter)
        {
            if (command.CmdId == CommandIds.LocateInApplication)
            {
                IssueViewModel vm = parameter as IssueViewModel;
                if (null != vm)
                {
                    // The indicator's type decides the path: a Revit indicator switches documents,
                    // and any other kind switches through the project navigator.
                    IRS.IssueIndicatorBase ind = AsIssueData(vm.Issue).GetIndicator();
                    bool issueIsCreatedInRevit = ind is RevitIssueIndicator;
                    
                    if (issueIsCreatedInRevit)
                    {
                        // In Revit environment switch to Document.
                        if (!AsIssueData(vm.Issue).SwitchToDocumentByRevitIndicator(true))
                        {
                            // After this error the method returns true without zooming or
                            // selecting anything.
                            Ump.Provider.MsgBox(LocalizedStrings.CommandsObserver_WillStart_Cannot_switch_to_the_target_document,
                                LocalizedStrings.CommandsObserver_WillStart_Error,
                                MessageBoxButton.OK, MessageBoxImage.Error);
                            return true;
                        }
                    }
                    else
                    {
                        // In NavisWorks environment switch to View
                        if (null != Application.Instance.ProjectDocument)
                            AsIssueData(vm.Issue).SwitchToDocumentByNavigatorIndicator(Application.Instance.ProjectDocument.Project);
                    }
                    // A missing active view after the switch stops the command by returning false.
                    UIView view = Application.Instance.UIApp.ActiveUIDocument.GetActiveUIView();
                    if (null == view) return false;
                    IRS.Cube cube = Application.Instance.UIApp.ActiveUIDocument.GetCubeFromIndicator(AsIssueData(vm.Issue));
                    // A cube known for the indicator takes priority: zoom to it, select, and
                    // finish.
                    if (!cube.Equals(IRS.Cube.NotSet))
                    {
                        view.ZoomAndCenterRectangle(cube.Min.ToXYZ(), cube.Max.ToXYZ());
                        Application.Instance.UIApp.ActiveUIDocument.SelectByIndicator(ind);
                        return true;
                    }
                    // Only issues not made in Revit fall back to their stored min and max points;
                    // a Revit issue without a cube gets no zoom.
                    if (!issueIsCreatedInRevit)
                    {
                        var issue = AsIssueData(vm.Issue);
                        XYZ min = issue.MinPoint.ToXYZ();
                        XYZ max = issue.MaxPoint.ToXYZ();
                        //May occure exception if min or max is outside visible space
                        try
                        {
                            // Any exception from the zoom or the selection is caught and reported,
                            // and the method still returns true.
                            view.ZoomAndCenterRectangle(min, max);
                            Application.Instance.UIApp.ActiveUIDocument.SelectByIndicator(ind);
                        }
                        catch 
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.CommandsObserver_WillStart_Cannot_zoom_into_the_selected_area_, 
                                LocalizedStrings.CommandsObserver_WillStart_Error,
                                MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    return true;
                }
            }
            // Other commands, and locate calls without an issue view model, proceed unchanged.
            return true;      
        }      
    }
}
