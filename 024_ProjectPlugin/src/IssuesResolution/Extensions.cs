using PwdiProject;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using Autodesk.Revit.UI;
using ProjectPlugin.ProjectCmdHandlers;
using Autodesk.Revit.DB;
using ProjectWise.Integrations.Common.IRS;
using IRS = ProjectWise.Integrations.Common.IRS;
using SolriLia;
using ProjectPlugin.Utils;
using DmsApi.Interfaces;

namespace ProjectPlugin.IssuesResolution
{
    /// <summary>
    /// Revit issues resolution infrastructure
    /// </summary>
    public static class Extensions
    {
        #region params management

        /// <summary>
        /// Converts .NET Point3D to Revit XYZ
        /// </summary>
        /// <param name="pnt">Point to be converted</param>
        public static XYZ ToXYZ(this Point3D pnt)
        {
            return new XYZ(Convert.ToDouble(pnt.X), Convert.ToDouble(pnt.Y), Convert.ToDouble(pnt.Z));
        }

        /// <summary>
        /// Converts Revit XYZ to .NET Point3D
        /// </summary>
        /// <param name="pnt">Point to be converted</param>
        public static Point3D ToPoint3d(this XYZ pnt)
        {
            return new Point3D
            {
                X = Convert.ToDouble(pnt.X),
                Y = Convert.ToDouble(pnt.Y),
                Z = Convert.ToDouble(pnt.Z)
            };
        }

        /// <summary>
        /// Returns the best ActiveUIView for the document.
        /// </summary>
        /// <param name="doc">Revit document</param>
        public static UIView GetActiveUIView(this UIDocument doc)
        {
            var activeView = doc.ActiveView;
            foreach (UIView view in doc.GetOpenUIViews())
            {
                if (view.ViewId.Equals(activeView.Id)) return view;
            }

            return null;
        }

        /// <summary>
        /// If issue has Revit indicator, it returns it or it returns ModelIssue indicator, otherwise, it returns Navigator indicator.
        /// </summary>
        /// <param name="issue">The issue data</param>
        public static IRS.IssueIndicatorBase GetIndicator(this IRS.IssueData issue)
        {
            var itemId = issue.Instance.properties.TryGetValue("_ItemId", out var v) ? v as string : null;

            if (!string.IsNullOrEmpty(itemId))
            {
                //Navigator indicator
                if (NavigatorIssueIndicator.Is(itemId))
                {
                    ProjectPlugin.Utils.Dms.Provider.WriteTrace("Navigator indicator found");
                    return new NavigatorIssueIndicator(itemId);
                }
                //Revit indicator
                if (RevitIssueIndicator.Is(itemId))
                {
                    ProjectPlugin.Utils.Dms.Provider.WriteTrace("Revit indicator found");
                    return new RevitIssueIndicator(itemId);
                }
            }

            //Legacy (ProjectWise 365) indicator
            itemId = issue.Instance.properties.TryGetValue("_ElementId", out v) ? v as string : null;

            if (!string.IsNullOrEmpty(itemId))
            {
                //Model indicator
                if (ModelIssueIndicator.Is(itemId))
                {
                    ProjectPlugin.Utils.Dms.Provider.WriteTrace("Model indicator found");
                    return new ModelIssueIndicator(itemId);
                }
            }

            ProjectPlugin.Utils.Dms.Provider.WriteTrace("No issue indicator found");
            return null;
        }

        /// <summary>
        /// Replaces the indicator by x given indicator.
        /// </summary>
        /// <param name="issue">The issue data</param>
        /// <param name="indicator">The indicator</param>
        public static bool SetIndicator(this IRS.IssueData issue, IRS.IssueIndicatorBase indicator)
        {
            issue.Instance.properties["_ItemId"] = indicator.ToString();
            return true;
        }

        /// <summary>
        /// Selects the elements of the RevitIssueIndicator in the given document.
        /// </summary>
        /// <param name="doc">The Revit UIDocument</param>
        /// <param name="indicator">The RevitIssueIndicator</param>
        public static void SelectByIndicator(this UIDocument doc, IRS.IssueIndicatorBase indicator)
        {
            try
            {
                doc.Selection.SetElementIds(indicator.ElementId.Select(el => new ElementId(int.Parse(el))).ToList());
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Returns the active selection is one or more Revit elements are selected or a borowed view rectangle otherwise.
        /// </summary>
        /// <param name="doc">Revit document</param>
        /// <param name="cube">Cube to set according to the selected elements ou view</param>
        public static RevitIssueIndicator GetSelectionAsIndicator(this UIDocument doc, ref Cube cube)
        {
            var indicator = new RevitIssueIndicator
            {
                FileName = doc.Document.PathName,
                RevitView = doc.ActiveView.Title
            };

            var selection = doc.Selection;
            if (selection != null)
            {
                var selectedIds = selection.GetElementIds();
                if (selectedIds.Any())
                {
                    indicator.ElementId = selectedIds.Select(elmId => elmId.ToString()).ToList();
                    var bBoxes = selectedIds.Select(elId => doc.Document.GetElement(elId).get_BoundingBox(doc.ActiveView)).Where(b => b != null).ToList();
                    if (bBoxes.Any())
                        cube = GetEnclosingCube(bBoxes);
                }
            }

            var item = RevitUtils.GetProjectItem(doc.Document, false, false, false);
            if (Application.Instance.ProjectDocument != null && item != null)
            {

                indicator.PwdiProject = Application.Instance.ProjectDocument?.Odmaid;
                indicator.ProjectItemRepositoryId = item.Document.RepositoryId;
            }

            if (string.IsNullOrEmpty(indicator.PwdiProject))
            {
                string prId = RevitUtils.GetAssociatedProject(doc.Document);

                if (!string.IsNullOrEmpty(prId))
                {
                    ProjectId objID = new ProjectId(prId);

                    indicator.PwdiProject = objID.Odmaid;
                }
            }

            return indicator;
        }

        /// <summary>
        /// Returns the cube that encloses the given bounding boxes.
        /// </summary>
        /// <param name="bBoxes">Bounding boxes of Revit elements, at least one</param>
        private static Cube GetEnclosingCube(IEnumerable<BoundingBoxXYZ> bBoxes)
        {
            return new Cube
            {
                Min = new Point3D
                {
                    X = Convert.ToDouble(bBoxes.Min(b => b.Min.X)),
                    Y = Convert.ToDouble(bBoxes.Min(b => b.Min.Y)),
                    Z = Convert.ToDouble(bBoxes.Min(b => b.Min.Z))
                },
                Max = new Point3D
                {
                    X = Convert.ToDouble(bBoxes.Max(b => b.Max.X)),
                    Y = Convert.ToDouble(bBoxes.Max(b => b.Max.Y)),
                    Z = Convert.ToDouble(bBoxes.Max(b => b.Max.Z))
                }
            };
        }

        /// <summary>
        /// Returns the display name of the given element, prefixed with its category and family name.
        /// </summary>
        /// <param name="doc">Revit document</param>
        /// <param name="elId">Revit element id</param>
        public static string GetElementName(this UIDocument doc, ElementId elId)
        {
            var el = doc.Document.GetElement(elId);
            var at = doc.Document.GetElement(el.GetTypeId());
            var pi = at?.GetType().GetProperty("FamilyName");
            var familyName = pi != null ? pi.GetValue(at) as string : "";
            return el.Category != null ? (string.IsNullOrEmpty(familyName) ? el.Category.Name : el.Category.Name + " : " + familyName) +
                                         ": " + el.Name : el.Name;
        }

        /// <summary>
        /// Returns the names of the selected Revit elements.
        /// </summary>
        /// <param name="doc">Revit document</param>
        public static List<string> GetSelectionAsNames(this UIDocument doc)
        {
            var selection = doc.Selection;
            if (selection != null)
            {
                var selectedIds = selection.GetElementIds();
                return selectedIds.Select(elId => doc.GetElementName(elId)).ToList();
            }
            //We are just not able to identify elements in question, probably a borrowed view
            return new List<string>();
        }

        /// <summary>
        /// Activates the 3D view by its name
        /// </summary>
        /// <param name="document">Revit document</param>
        /// <param name="targetViewTitle">Name of the view in question</param>
        public static bool Activate3DView(this UIDocument document, string targetViewTitle)
        {
            var doc = Application.Instance.UIApp.ActiveUIDocument.Document;

            ElementClassFilter viewClassFilter = new ElementClassFilter(typeof(View));
            FilteredElementCollector views3D = new FilteredElementCollector(doc).WherePasses(viewClassFilter);
            View active3DRevitView = null;
            View active3DCurrentView = null;

            foreach (View view in views3D)
            {
                //3D view API names "{3d}" it does not let create new ones with this name.
                if (view.Name == "{3D}") active3DCurrentView = view;
                if (!string.IsNullOrEmpty(targetViewTitle) && view.Title == targetViewTitle) active3DRevitView = view;
            }

            if (active3DRevitView == null && active3DCurrentView == null)
            {
                return false;
            }

            document.ActiveView = active3DRevitView ?? active3DCurrentView;
            return true;
        }

        /// <summary>
        /// Implementation for <see cref="IssueIndicators.RevitIssueIndicator"/>
        /// </summary>
        /// <param name="issue">The issue data</param>
        /// <param name="allowChangeProject">Set true if you want to allow the SwitchToDocumentByRevitIndicator method to switch to a different project then the current one</param>
        public static bool SwitchToDocumentByRevitIndicator(this IRS.IssueData issue, bool allowChangeProject)
        {
            var indicator = issue.GetIndicator() as RevitIssueIndicator;
            if (indicator == null) return false;

            if (string.IsNullOrEmpty(indicator.PwdiProject)) return false;

            if (string.IsNullOrEmpty(indicator.ProjectItemRepositoryId) && Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var fileName = System.IO.Path.GetFileName(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                var iFileName = System.IO.Path.GetFileName(indicator.FileName);
                return fileName != null && string.Compare(fileName, iFileName, true) == 0 &&
                       Application.Instance.UIApp.ActiveUIDocument.Activate3DView(indicator.RevitView);
            }

            if (Application.Instance.ProjectDocument?.Odmaid != indicator.PwdiProject)
            {
                if (!allowChangeProject || !Application.Instance.ProjectDocManager.OpenProject(indicator.PwdiProject, Application.Instance.ProjectViewModel.RecentListViewModel, false))
                    return false;
            }

            var item = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(itm =>
                    itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Models && itm.Document.RepositoryId == indicator.ProjectItemRepositoryId);
            if (item == null) return false;

            //Current document
            if (Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var prItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (prItem != null && prItem.Document.RepositoryId == item.Document.RepositoryId)
                    return Application.Instance.UIApp.ActiveUIDocument.Activate3DView(indicator.RevitView);
            }

            //Open documents
            foreach (var document in Application.Instance.ApplicationServicesApp.Documents.Cast<Document>())
            {
                var prItem = RevitUtils.GetProjectItem(document, false, false, false);
                if (prItem != null && prItem.Document.RepositoryId == item.Document.RepositoryId)
                {
                    var uiDoc = Application.Instance.UIApp.OpenAndActivateDocument(document.PathName);
                    if (uiDoc != null)
                        return uiDoc.Activate3DView(indicator.RevitView);
                }
            }

            //Open document
            //unfortunately open handler does not provide a handler instance to determine the status of the operation
            //thus we need to check the current doc at the end
            new OpenCommandPwdiHandler(false, false, false).WillStart(item);

            //Current document
            if (Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var prItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (prItem != null && prItem.Document.RepositoryId == item.Document.RepositoryId)
                    return Application.Instance.UIApp.ActiveUIDocument.Activate3DView(indicator.RevitView);
            }
            return false;
        }

        /// <summary>
        /// Implementation for <see cref="IssueIndicators.NavigatorIssueIndicator"/>
        /// </summary>
        /// <param name="issue">The issue data</param>
        /// <param name="project">Current PWDI <see cref="PwdiProject.Project"/></param>
        public static bool SwitchToDocumentByNavigatorIndicator(this IRS.IssueData issue, Project project)
        {
            var modelName = System.IO.Path.GetFileNameWithoutExtension(issue.ModelName);

            var imodelItem = project.ItemsFlat.FirstOrDefault(itm =>
                itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Spatial &&
                (System.IO.Path.GetFileNameWithoutExtension(itm.Document.OriginalName) == modelName));

            if (imodelItem == null) return false;

            if (imodelItem.SourceModelDocumentId == Guid.Empty && Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var fileName = System.IO.Path.GetFileName(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                var iFileName = System.IO.Path.GetFileName(imodelItem.SourceModelDocumentName);
                return fileName != null && string.Compare(fileName, iFileName, true) == 0 && Application.Instance.UIApp.ActiveUIDocument.Activate3DView(imodelItem.SourceModelView);
            }

            var item = project.ItemsFlat.FirstOrDefault(itm =>
                    itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Models && itm.Id == imodelItem.SourceModelDocumentId);
            if (item == null) return false;
            //Current document
            if (Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var prItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (prItem != null && prItem.Document.RepositoryId == item.Document.RepositoryId)
                    return Application.Instance.UIApp.ActiveUIDocument.Activate3DView(imodelItem.SourceModelView);
            }

            //Open documents
            foreach (var document in Application.Instance.ApplicationServicesApp.Documents.Cast<Document>())
            {
                var prItem = RevitUtils.GetProjectItem(document, false, false, false);
                if (prItem != null && prItem.Document.RepositoryId == item.Document.RepositoryId)
                {
                    var uiDoc = Application.Instance.UIApp.OpenAndActivateDocument(document.PathName);
                    if (uiDoc != null)
                        return uiDoc.Activate3DView(imodelItem.SourceModelView);
                }
            }

            //Open document
            //unfortunately open handler does not provide a handler instance to determine the status of the operation
            //thus we need to check the current doc at the end
            new OpenCommandPwdiHandler(true, false, false).WillStart(item);

            //Current document
            if (Application.Instance.UIApp.ActiveUIDocument != null)
            {
                var prItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (prItem != null && prItem.Document.RepositoryId == item.Document.RepositoryId)
                    return Application.Instance.UIApp.ActiveUIDocument.Activate3DView(imodelItem.SourceModelView);
            }
            return false;
        }

        /// <summary>
        /// Sets the value of the <see cref="Cube"/> according to the indicator
        /// </summary>
        /// <param name="doc">Revit document</param>
        /// <param name="issue">The issue data</param>
        public static Cube GetCubeFromIndicator(this UIDocument doc, IRS.IssueData issue)
        {
            var defaultCube = Cube.NotSet;

            var indicator = issue.GetIndicator();
            if (indicator == null) return defaultCube;
            if (indicator.ElementId == null || !indicator.ElementId.Any()) return defaultCube;

            //Calculate the cube
            try
            {
                var selectedEls = indicator.ElementId.Select(selId => new ElementId(int.Parse(selId)))
                                                     .Select(elId => doc.Document.GetElement(elId))
                                                     .Where(el => el != null)
                                                     .Select(el => el.get_BoundingBox(doc.ActiveView));
                var bBoxes = selectedEls as BoundingBoxXYZ[] ?? selectedEls.ToArray();
                if (!bBoxes.Any()) return defaultCube;
                return GetEnclosingCube(bBoxes);
            }
            catch
            {
                //Memory of the deleted or modified element, always try except
            }

            return defaultCube;
        }

        #endregion
    }
}
