/*
 * Links Revit selections and issue records in both directions. GetSelectionInst builds a new issue
 * instance typed after a given issue from the current selection, storing a Revit indicator, the
 * selection's enclosing cube and the document title, and refuses when the document is not tied to
 * a project item. SelectElement goes the other way: it reads the issue's indicator, switches to
 * the matching document and 3D view, then zooms to the cube of the indicator's elements or, for
 * other indicators, to the issue's stored points, and selects those elements.
 */
using PwdiProjectPresentation.Messages;
using System;
using System.Linq;
using PwdiProject;
using System.Windows;
using ProjectWise.Integrations.Common.IRS;
using IRS = ProjectWise.Integrations.Common.IRS;
using Autodesk.Revit.UI;
using ProjectPlugin.ProjectCmdHandlers;
using Autodesk.Revit.DB;
using SolriLia;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IssuesResolution
{
    /// <summary>
    /// Selects Revit elements for issues and creates issue instances from the current Revit selection.
    /// </summary>
    public class RevitIssueElementSelector
    {
        /// <summary>
        /// Creates new <see cref="IRS.Instance"/> which represents the given belongs of type <see cref="IssueData"/> with the set indicator and Cube for it.
        /// </summary>
        public IRS.Instance GetSelectionInst(IRS.IssueData issue)
        {
            if (issue == null) return null;

            var doc = Application.Instance.UIApp.ActiveUIDocument;
            if (doc == null) return null;

            // Cube.NotSet stays in place unless GetSelectionAsIndicator finds selected elements
            // with bounding boxes in the active view and overwrites it through ref.
            Cube selectionCube = Cube.NotSet;
            var indicator = doc.GetSelectionAsIndicator(ref selectionCube);
            if (indicator == null) return null;

            // Both ids are required because SwitchToDocumentByRevitIndicator returns false without
            // PwdiProject and, without a repository id, can only match the active file by name.
            if (string.IsNullOrEmpty(indicator.PwdiProject) || string.IsNullOrEmpty(indicator.ProjectItemRepositoryId))
            {
                Ump.Provider.MsgBox(LocalizedStrings.CurrentDocumentIsNotIncludedInProjectContinue, LocalizedStrings.Couldnotcreateissue, MessageBoxButton.OK, MessageBoxImage.Hand);
                return null;
            }

            var issueData = IssueData.NewOfType(issue);
            issueData.SetIndicator(indicator);
            // The cube is copied only when the selection produced one, leaving the new issue's
            // default otherwise.
            if (!selectionCube.Equals(Cube.NotSet)) issueData.Cube = selectionCube;
            issueData.ModelName = Application.Instance.UIApp.ActiveUIDocument.Document.Title;

            return issueData.Instance;
        }

        /// <summary>
        /// Selects Revit element(s) based on issue data
        /// </summary>
        public void SelectElement(IRS.IssueData issue)
        {
            if (issue == null) return;
            IRS.IssueIndicatorBase indicator = issue.GetIndicator();

            //Switch document
            bool isRevit = indicator is RevitIssueIndicator;
            // Only a Revit indicator aborts on a failed switch; for any other or missing indicator
            // the switch result is ignored and zooming proceeds in whatever view is active.
            if (isRevit)
            {
                if (!issue.SwitchToDocumentByRevitIndicator(true))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.CommandsObserver_WillStart_Cannot_switch_to_the_target_document, LocalizedStrings.CommandsObserver_WillStart_Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
            }
            else if (Application.Instance.ProjectDocument != null)
            {
                issue.SwitchToDocumentByNavigatorIndicator(Application.Instance.ProjectDocument.Project);
            }

            //Zoom at
            var currentUIView = Application.Instance.UIApp.ActiveUIDocument.GetActiveUIView();
            // No open UI view matches the active view, so there is nothing to zoom.
            if (currentUIView == null) return;

            // Built from the bounding boxes of the indicator's element ids in the active view;
            // NotSet when there are no ids, no elements are found, or parsing throws.
            var issueCube = Application.Instance.UIApp.ActiveUIDocument.GetCubeFromIndicator(issue);
            if (!issueCube.Equals(Cube.NotSet))
            {
                currentUIView.ZoomAndCenterRectangle(issueCube.Min.ToXYZ(), issueCube.Max.ToXYZ());
                Application.Instance.UIApp.ActiveUIDocument.SelectByIndicator(indicator);
            }
            else if (!isRevit)
            {
                // For a Revit indicator without a usable cube, nothing is zoomed or selected.
                var xyzMin = issue.MinPoint.ToXYZ();
                var xyzMax = issue.MaxPoint.ToXYZ();
                //Zoom by coordinates
                try
                {
                    currentUIView.ZoomAndCenterRectangle(xyzMin, xyzMax);
                    // SelectByIndicator swallows its own errors, so a missing indicator or bad id
                    // leaves the selection unchanged.
                    Application.Instance.UIApp.ActiveUIDocument.SelectByIndicator(indicator);
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.CommandsObserver_WillStart_Cannot_zoom_into_the_selected_area_, LocalizedStrings.CommandsObserver_WillStart_Error, MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
        }
    }
}
