/*
 * Hooks the issue palette's commands into the drawing editor by registering an observer that the
 * command layer consults before and during execution. It enables the locate command only while a
 * drawing is active, fills a new issue from the active drawing's selection, and on locate either
 * zooms to the issue's entities or shows an error for indicators of other kinds. Commands not
 * handled here are allowed and left untouched.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using System;
using IssuesProvider.IrsModel;
using IssueIndicatorBase = ProjectWise.Integrations.Common.IRS.IssueIndicatorBase;
using IssuesPresentation.Utils;
using IssuesPresentation;
using System.Windows;
using System.IO;

namespace IssuesResolution
{
    public class CommandsObserver : ICommandObserver
    {
        /// <summary>
        /// Must run before any command executes; it replaces whatever observer is held in the
        /// shared static property.
        /// </summary>
        public static void InitCommandsObserver()
        {
            IssuesPresentation.Utils.ObservableCommand.Observer = new CommandsObserver();
        }

        public bool? CanExecute(ObservableCommand command, object parameter)
        {
            switch (command.CmdId)
            {
                case CommandIds.LocateInApplication:
                    // Locate needs a document to zoom in, so it is disabled while none is active.
                    return null != Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                default:
                    break;
            }
            return true;
        }

        public void Ended(ObservableCommand command, object parameter)
        {
        }

        /// <summary>
        /// Returns false only for a create command with no issue parameter or no active document;
        /// every other case returns true.
        /// </summary>
        public bool InitialiseParameter(ObservableCommand command, object parameter)
        {
            switch (command.CmdId)
            {
                case CommandIds.CreateIssue:
                    Issue newIssue = parameter as Issue;
                    if (null == newIssue) return false;

                    Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    if (null == doc) return false; // may happen when no document is active or in Transition (i.e.  ACSmAssemblyRegenerationContext)

                    // Initialise Indicator
                    Cube cube = Cube.NotSet;
                    // The cube starts as NotSet and is passed by reference so the selection call
                    // can fill it; it is copied to the issue only if it changed.
                    var indicator = doc.GetSelectionAsIndicator(ref cube);

                    newIssue.SetIndicator(indicator);

                    if (!cube.Equals(Cube.NotSet))
                    {
                        newIssue.Cube = cube;
                    }

                    // Stores only the file-name part of the document name, e.g. a document named
                    // C:\work\plan.dwg gives plan.dwg.
                    newIssue.ModelName = Path.GetFileName(doc.Name);
                    break;
                default:
                    break;
            }
            return true;
        }

        public bool WillStart(ObservableCommand command, object parameter)
        {
            switch (command.CmdId)
            {
                case CommandIds.LocateInApplication:
                    IssueViewModel selectedIssue = parameter as IssueViewModel;
                    if (null != selectedIssue)
                    {
                        IssueIndicatorBase indicator = selectedIssue.Issue.GetIndicator();
                        // Only ACAD indicators can be zoomed to; other indicator kinds bring up
                        // the error message instead.
                        if (indicator is ACADIssueIndicator)
                        {
                            selectedIssue.Issue.ZoomEntitiesByACADIndicator();
                        }
                        else
                        {
                            MessageBox.Show(ODMAManagedArx.LocalizedStrings.IssueTypeNotSupportedError,
                                ODMAManagedArx.LocalizedStrings.Error,
                                MessageBoxButton.OK, 
                                MessageBoxImage.Hand);
                        }
                    }
                    break;
                default:
                    break;
            }
            // Returns true even after the error box, so the command proceeds either way.
            return true;
        }
    }
}
