/*
 * Extension methods that link issue records to Revit models. An element reference is stored as a
 * string under an issue's "_ItemId" property, and it can be built from the current Revit selection
 * together with a bounding cube. Later the stored reference is used to bring forward the right
 * project and document, activate a 3D view, reselect the elements and recompute their bounds.
 * GetIndicator is the reading path, used by the Revit switch and cube methods, while
 * GetSelectionAsIndicator and SetIndicator form the writing path. The switch methods try the
 * active document first, then any open document with a matching repository id, and last an
 * open-command handler, after which they check the active document again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;
using IssuesProvider.IrsModel;
using ZalteRen;
using ZalteRenPresentation.Messages;
using SolriLia;
using ProjectPlugin.ProjectCmdHandlers;
using ProjectPlugin.Utils;
using Project = ZalteRen.Project;
using Util = ZalteRenPresentation.Util;
using Application = ZalteRenPresentation.Application;

namespace ProjectPlugin.IssuesResolution
{
    public static class Extensions
    {
        public static XYZ ToXYZ(this Point3D pnt)
        {
            return new XYZ(Convert.ToDouble(pnt.X), Convert.ToDouble(pnt.Y), Convert.ToDouble(pnt.Z)); 
        }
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
        /// Returns UIView for passed UIDocument ACTIVE view
        /// </summary>
        public static UIView GetActiveUIView(this UIDocument doc)
        {
            // Matches the open UI views by ViewId; the result is null when the active view has no
            // open UIView counterpart.
            View view = doc.ActiveView;
            foreach (UIView uiview in doc.GetOpenUIViews())
            {
                if (uiview.ViewId.Equals(view.Id))
                    return uiview;
            }
            return null;
        }




        /// <summary>
        /// Gets an indicator
        /// </summary>
        public static IssueIndicatorBase GetIndicator(this Issue issue)
        {
            // The indicator is a string under the "_ItemId" key of the issue instance's property
            // dictionary; a missing key or a non-string value yields null.
            object value;
            if (!issue.Instance.properties.TryGetValue("_ItemId", out value))
                return null;
            var str = value as string;
            if (null == str)
                return null;
            // The Navigator format is tested before the Revit format, so a string that passes both
            // Is checks becomes a NavigatorIssueIndicator; a string that passes neither gives
            // null.
            if (NavigatorIssueIndicator.Is(str))
            {
                return new NavigatorIssueIndicator(str);
            }
            if (RevitIssueIndicator.Is(str))
            {
                return new RevitIssueIndicator(str);
            }
            return null;
        }

        /// <summary>
        /// Sets an indicator
        /// </summary>
        public static bool SetIndicator(this Issue issue, IssueIndicatorBase indicator)
        {
            // Overwrites any existing "_ItemId" with the indicator's string form, which
            // GetIndicator parses back later; the result is always true.
            issue.Instance.properties["_ItemId"] = indicator.ToString();
            return true;
        }

        public static void SelectByIndicator(this UIDocument doc, IssueIndicatorBase indicator)
        {
            try
            {
                // Ids are stored as strings and parsed with int.Parse; a bad id throws while the
                // list is built, before SetElementIds runs, and the empty catch then leaves the
                // selection as it was.
                doc.Selection.SetElementIds(indicator.ElementId.Select(el => new ElementId(int.Parse(el))).ToList());
            }
            catch { }
        }

        /// <summary>
        /// Builds an indicator from the current selection and fills the cube with its bounds
        /// </summary>
        public static RevitIssueIndicator GetSelectionAsIndicator(this UIDocument doc , ref Cube cube)
        {
            // The file path and active view title are recorded so SwitchToDocumentByRevitIndicator
            // can later match the file by name and reactivate the view by title.
            var indicator = new RevitIssueIndicator
            {
                FileName = doc.Document.PathName,
                RevitView = doc.ActiveView.Title,
            };
            var selection = doc.Selection;
            if (null != selection)
            {
                var elmIds = selection.GetElementIds();
                if (elmIds.Any())
                {
                    indicator.ElementId = elmIds.Select(elmId => elmId.ToString()).ToList();
                    // Boxes are taken in the active view, and elements without a box there are
                    // dropped, so the cube spans only elements that have one.
                    var boxes = elmIds.Select(elId => doc.Document.GetElement(elId).get_BoundingBox(doc.ActiveView)).Where(b => null != b).ToList();
                    // The cube is the union of all boxes: boxes (0,0,0)-(1,1,1) and
                    // (2,-1,0)-(3,2,4) give Min (0,-1,0) and Max (3,2,4). With no boxes, the ref
                    // cube keeps whatever the caller passed in.
                    if (boxes.Any())
                    {
                        cube.Min = new Point3D
                                       {
                                           X = Convert.ToDouble(boxes.Min(b => b.Min.X)),
                                           Y = Convert.ToDouble(boxes.Min(b => b.Min.Y)),
                                           Z = Convert.ToDouble(boxes.Min(b => b.Min.Z))
                                       };
                        cube.Max = new Point3D
                                       {
                                           X = Convert.ToDouble(boxes.Max(b => b.Max.X)),
                                           Y = Convert.ToDouble(boxes.Max(b => b.Max.Y)),
                                           Z = Convert.ToDouble(boxes.Max(b => b.Max.Z)),
                                       };
                    }
                }
            }


            // The project id and model repository id come from the open project document, but only
            // when the Revit file maps to a project item; SwitchToDocumentByRevitIndicator needs
            // these to find the model again.
            var projItem = RevitUtils.GetProjectItem(doc.Document, false, false, false);
            if (null != Application.Instance.ProjectDocument && null != projItem)
            {
                indicator.ZalteRen = Application.Instance.ProjectDocument.Odmaid;
                indicator.ProjectItemRepositoryId = projItem.Document.RepositoryId;
            }


            // Fallback for when the project id is still empty: it is taken from the project
            // associated with the document. When the block above did not run,
            // ProjectItemRepositoryId stays unset, and SwitchToDocumentByRevitIndicator then
            // matches by file name instead.
            if (string.IsNullOrEmpty(indicator.ZalteRen))
            {
                var assProjId = RevitUtils.GetAssociatedProject(doc.Document);
                if (!string.IsNullOrEmpty(assProjId))
                {
                    var projId = new ProjectId(assProjId);
                    indicator.ZalteRen = projId.Odmaid;
                }
            }
            return indicator;
        }
        /// <summary>
        /// Builds a label from the category, the type's FamilyName and the element name. For
        /// example, "Walls", "Basic Wall" and "Generic" give "Walls : Basic Wall: Generic".
        /// FamilyName is read by reflection, and a missing property or null value drops that part.
        /// An element without a category yields only its name.
        /// </summary>
        public static string GetElementName(this UIDocument doc,ElementId elId)
        {
            var el = doc.Document.GetElement(elId);
            var elType = doc.Document.GetElement(el.GetTypeId());
            var pFamilyName = (null != elType ? elType.GetType().GetProperty("FamilyName") : null);

            var familyName = (null != pFamilyName ? pFamilyName.GetValue(elType) as string : "");
            if (null != el.Category)
            {
                var category = string.IsNullOrEmpty(familyName) ? el.Category.Name : el.Category.Name + " : " + familyName;
                return category + ": " + el.Name;
            }
            return el.Name;
        }
        /// <summary>
        /// Gives one label per selected element id; an absent selection gives an empty list.
        /// </summary>
        public static List<string> GetSelectionAsNames(this UIDocument doc)
        {
            var selection = doc.Selection;
            if (null != selection)
                return selection.GetElementIds().Select(elId => doc.GetElementName(elId)).ToList();
            return new List<string>();
        }

        /// <summary>
        /// Активирует 3D вид
        /// </summary>
        /// <param name="targetViewTitle">Имя вида, который следует сделать текущим</param>
        public static bool Activate3DView(this UIDocument document, string targetViewTitle)
        {
            // Views are collected from the application's active document, while the document
            // argument only receives the new ActiveView.
            var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
            var views = new ViewSet();
            var collector = new ElementClassFilter(typeof(Autodesk.Revit.DB.View));
            var viewCollector = new FilteredElementCollector(doc);
            viewCollector = viewCollector.WherePasses(collector);
            Autodesk.Revit.DB.View viewByTitle = null;
            Autodesk.Revit.DB.View defaultCube = null;
            // The scan keeps the last view named "{3D}" and the last view whose Title equals
            // targetViewTitle; a null or empty title skips title matching.
            foreach (var el in viewCollector)
            {
                var view = (el as Autodesk.Revit.DB.View);
                if (view.Name == "{3D}")
                    defaultCube = view;
                if (!string.IsNullOrEmpty(targetViewTitle))
                {
                    if (view.Title == targetViewTitle)
                        viewByTitle = view;
                }
            }
            // The titled view wins over the default "{3D}" view; with neither found nothing
            // changes and false is returned.
            if (null == viewByTitle && null == defaultCube)
                return false;
            document.ActiveView = null == viewByTitle ? defaultCube : viewByTitle;
            return true;
        }
        /// <summary>
        /// Переключает на документ с указанным номером проекта и именем модели
        /// </summary>
        public static bool SwitchToDocumentByRevitIndicator(this Issue issue, bool allowChangeProject)
        {
            // Only Revit-format indicators are handled; a Navigator indicator, no indicator, or an
            // empty project id all give false.
            var indicator = issue.GetIndicator() as RevitIssueIndicator;
            if (indicator == null)
                return false;
            
            if (string.IsNullOrEmpty(indicator.ZalteRen))
                return false;
            // Without a model repository id, the active document's file name is compared with the
            // stored one, ignoring case, so "C:\a\Tower.rvt" matches "D:\b\TOWER.RVT". If no
            // document is active, execution falls through to the project lookup.
            if (string.IsNullOrEmpty(indicator.ProjectItemRepositoryId))
            {
                if (null != Application.Instance.UIApp.ActiveUIDocument)
                {
                    var currFileName = Path.GetFileName(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                    var neededFileName = Path.GetFileName(indicator.FileName);
                    if (null != currFileName && 0 == string.Compare(currFileName, neededFileName, true))
                        return Activate3DView(Application.Instance.UIApp.ActiveUIDocument, indicator.RevitView);
                    return false;
                }
            }

                //open the indicator's project if needed
                if (Application.Instance.ProjectDocument?.Odmaid != indicator.ZalteRen)
                {
                    // The open project is changed only when the caller allows it, and a failing
                    // OpenProject also ends with false.
                    if (!allowChangeProject)
                        return false;
                    if (!Application.Instance.ProjectDocManager.OpenProject(indicator.ZalteRen, Application.Instance.ProjectViewModel.RecentListViewModel,false))
                        return false;
                }
            // The target model is the project item inside a Models folder whose repository id
            // equals the stored one.
            var imodelItem = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(
                itm => itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Models
                            && itm.Document.RepositoryId == indicator.ProjectItemRepositoryId);

            if (null == imodelItem)
                return false;

            //switch to current document if needed
            if (null != Application.Instance.UIApp.ActiveUIDocument)
            {
                // If the active document already is that model, only the view is switched.
                var itProj = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (null != itProj && itProj.Document.RepositoryId == imodelItem.Document.RepositoryId)
                { 
                    return Activate3DView(Application.Instance.UIApp.ActiveUIDocument,indicator.RevitView);
                }
            }

            //find opened document
            foreach (var rd in Application.Instance.ApplicationServicesApp.Documents.Cast<Document>())
            {
                // Each open Revit document is mapped to its project item, and the first one with
                // the matching repository id is activated through OpenAndActivateDocument using
                // its own path.
                var docProj = RevitUtils.GetProjectItem(rd, false, false, false);
                if (null == docProj)
                    continue;
                if (docProj.Document.RepositoryId == imodelItem.Document.RepositoryId)
                {
                    var uiDoc = Application.Instance.UIApp.OpenAndActivateDocument(rd.PathName);
                    if (null != uiDoc)
                        return Activate3DView(uiDoc,indicator.RevitView);
                }
            }


            // As a last resort, the item is opened through the command handler. Afterwards the
            // active document is checked again, and only a repository id match counts as success.
            var pch = new OpenCommandGarlavelHandler(false, false, false);
            
            pch.WillStart(imodelItem);

            if (null != Application.Instance.UIApp.ActiveUIDocument)
            {
                var itProj = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (null != itProj && itProj.Document.RepositoryId == imodelItem.Document.RepositoryId)
                {
                    return Activate3DView(Application.Instance.UIApp.ActiveUIDocument, indicator.RevitView);
                }
            }
            return false;
        }

        public static bool SwitchToDocumentByNavigatorIndicator(this Issue issue, Project project)
        {
            // The issue's model name is matched without its extension against items in a
            // NavigatorModels folder, case-sensitively: "Tower.nwd" and item "Tower.nwc" both
            // reduce to "Tower".
            var modelName = Path.GetFileNameWithoutExtension(issue.ModelName);
            var imodelItem = project.ItemsFlat.FirstOrDefault(
                itm => itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.NavigatorModels
                            && Path.GetFileNameWithoutExtension(itm.Name) == modelName);
            if (null == imodelItem)
                return false;

            //if revit document then just activate it
            if (imodelItem.SourceModelDocumentId == Guid.Empty)
            {
                if (null != Application.Instance.UIApp.ActiveUIDocument)
                {
                    var currFileName =
                        Path.GetFileName(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                    var neededFileName = Path.GetFileName(imodelItem.SourceModelDocumentName);
                    if (null != currFileName && 0 == string.Compare(currFileName, neededFileName, true))
                        return Activate3DView(Application.Instance.UIApp.ActiveUIDocument, imodelItem.SourceModelView);
                    return false;
                }
            }

            // The source model is the Models-folder item whose Id equals SourceModelDocumentId.
            // From here the steps mirror SwitchToDocumentByRevitIndicator, with SourceModelView as
            // the view title.
            var sourceModelItem = project.ItemsFlat.FirstOrDefault(
                itm => itm.ParentFolder != null && itm.ParentFolder.FolderRole == FolderRole.Models && itm.Id == imodelItem.SourceModelDocumentId);
         
            if (null == sourceModelItem)
                return false;

            //switch to current document if needed
            if (null != Application.Instance.UIApp.ActiveUIDocument)
            {
                var activeItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (null != activeItem && activeItem.Document.RepositoryId == sourceModelItem.Document.RepositoryId)
                {
                    return Activate3DView(Application.Instance.UIApp.ActiveUIDocument,imodelItem.SourceModelView);
                }
            }


            //find opened document
            foreach (var rd in Application.Instance.ApplicationServicesApp.Documents.Cast<Document>())
            {
                var docProj = RevitUtils.GetProjectItem(rd, false, false, false);
                if (null == docProj)
                {
                    continue;
                }
                if (docProj.Document.RepositoryId == sourceModelItem.Document.RepositoryId)
                {

                    var uiDoc = Application.Instance.UIApp.OpenAndActivateDocument(rd.PathName);
                    if (null != uiDoc)
                        return Activate3DView(uiDoc,imodelItem.SourceModelView);
                }
            }

            var pch = new OpenCommandGarlavelHandler(true, false, false); 

            pch.WillStart(sourceModelItem);

            if (null != Application.Instance.UIApp.ActiveUIDocument)
            {
                var itProj = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                if (null != itProj && itProj.Document.RepositoryId == sourceModelItem.Document.RepositoryId)
                {


                    return Activate3DView(Application.Instance.UIApp.ActiveUIDocument, imodelItem.SourceModelView);
                }
            }

            return false;
        }

        public static Cube GetCubeFromIndicator(this UIDocument doc, Issue issue)
        {
            // Recomputes the bounds of the issue's stored elements in the active view, and ids
            // that resolve to no element are skipped.
            var indicator = issue.GetIndicator();
            try
            {
                if (null != indicator && null != indicator.ElementId && indicator.ElementId.Any())
                {
                    var ids = indicator.ElementId.Select(selId => new ElementId(int.Parse(selId)));
                    var els = ids.Select(doc.Document.GetElement).Where(el=>el != null);
                    // The query is lazy, so ids are parsed and elements fetched again on each Any,
                    // Min and Max pass. A null box makes a Min/Max lambda throw, and the catch
                    // turns that, like an unparsable id, into Cube.NotSet.
                    var boxes = els.Select(el => el.get_BoundingBox(doc.ActiveView));
                    if (!boxes.Any())
                    {
                        var cube = Cube.NotSet;
                        return cube;
                    }
                    else
                    {
                        var cube = new Cube();
                        cube.Min = new Point3D
                        {
                            X = Convert.ToDouble(boxes.Min(b => b.Min.X)),
                            Y = Convert.ToDouble(boxes.Min(b => b.Min.Y)),
                            Z = Convert.ToDouble(boxes.Min(b => b.Min.Z))
                        };
                        cube.Max = new Point3D
                        {
                            X = Convert.ToDouble(boxes.Max(b => b.Max.X)),
                            Y = Convert.ToDouble(boxes.Max(b => b.Max.Y)),
                            Z = Convert.ToDouble(boxes.Max(b => b.Max.Z))
                        };
                        return cube;
                    }
                }
            }
            catch { }
            return Cube.NotSet;
        }
    }
}
