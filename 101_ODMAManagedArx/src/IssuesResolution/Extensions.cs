/*
 * Links issues to AutoCAD drawing selections: GetSelectionAsIndicator records the drawing's ODMA
 * id, file name, current layout handle and selected entity handles, and SetIndicator writes that
 * indicator as a string into the issue's "_ItemId" property. GetIndicator reads the string back,
 * and ZoomEntitiesByACADIndicator uses it in a fixed order. It resolves the ODMA id to a path,
 * finds that drawing among the open documents, activates it, switches to the stored layout, and
 * then selects and zooms to the stored entities. Each failure along that path shows a message box
 * and stops, except unresolvable entity handles, which are only logged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using ODMAManagedArx;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.EditorInput;
using IssuesProvider.IrsModel;
using IssueIndicatorBase = ProjectWise.Integrations.Common.IRS.IssueIndicatorBase;
using Autodesk.AutoCAD;
using Autodesk.AutoCAD.Internal;
using System.Windows;
using System.IO;
using Autodesk.AutoCAD.Windows.Data;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace IssuesResolution
{
    static class Extensions
    {
        /// <summary>
        /// Stores the serialized form produced by the indicator's ToString, which GetIndicator
        /// parses back.
        /// </summary>
        public static void SetIndicator(this Issue issue, IssueIndicatorBase indicator)
        {
            issue.Instance.properties["_ItemId"] = indicator.ToString();
        }

        /// <summary>
        /// Returns null when the property is missing, is not a string, is empty, or lacks the
        /// "/ACAD?" prefix, so callers must handle null.
        /// </summary>
        public static IssueIndicatorBase GetIndicator(this Issue issue)
        {
            object propId;
            // TryGetValue leaves propId null when the key is absent, and the following `as string`
            // then gives null.
            issue.Instance.properties.TryGetValue("_ItemId", out propId);
            var propIdStr = propId as string;
            if (!string.IsNullOrEmpty(propIdStr))
            {
                if (ACADIssueIndicator.Is(propIdStr))
                {
                    return new ACADIssueIndicator(propIdStr);
                }
            }
            return null;
        }

        /// <summary>
        /// If the layout manager cannot resolve the current layout name, the layout dictionary is
        /// searched by that name instead. If both fail, the handle of a null id is returned.
        /// </summary>
        private static string GetCurrentLayoutID() //returns handle
        {
            var layoutName = LayoutManager.Current.CurrentLayout;
            var layoutId = LayoutManager.Current.GetLayoutId(layoutName);
            if (layoutId.IsNull)
            {
                using (var trans = Application.DocumentManager.CurrentDocument.Database.TransactionManager.StartTransaction())
                {
                    var layoutDict = trans.GetObject(Application.DocumentManager.CurrentDocument.Database.LayoutDictionaryId, OpenMode.ForRead) as DBDictionary;
                    if (null != layoutDict)
                    {
                        if (layoutDict.Contains(layoutName))
                        {
                            layoutId = layoutDict.GetAt(layoutName);
                        }
                    }
                }
            }
            // ZoomEntitiesByACADIndicator parses this handle string back as hexadecimal.
            return layoutId.Handle.ToString();
        }

        /// <summary>
        /// FileName is always set. Location is set only when the native ODMA lookup succeeds.
        /// LayoutId and ElementId are set only when the selection prompt returns OK, so a cancelled
        /// prompt gives an indicator with no elements, which ZoomEntitiesByACADIndicator ignores.
        /// </summary>
        public static ACADIssueIndicator GetSelectionAsIndicator(this Document doc, ref Cube cube)
        {
            var indicator = new ACADIssueIndicator();
            indicator.FileName = doc.Name;
            // The capacity of 255 is the buffer the native call writes the ODMA id into.
            var idVar = new StringBuilder(255);
            if (odmaClient.NativeMethods.GetOdmaIdByLocalPath(doc.Name, idVar))
            {
                indicator.Location = idVar.ToString();
            }
            PromptSelectionResult sel = doc.Editor.GetSelection();
            if (sel.Status == Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
            {
                indicator.LayoutId = GetCurrentLayoutID();
                // The ElementId setter joins these handles with ';'.
                indicator.ElementId = sel.Value.GetObjectIds().Select(objId => objId.Handle.ToString()).ToList();
            }
            return indicator;
        }

        public static void ZoomEntitiesByACADIndicator(this Issue issue)
        {
            var indicator = issue.GetIndicator() as ACADIssueIndicator;
            if (indicator == null)
                return;
            // With no stored entities there is nothing to zoom to, so the method returns without
            // any message.
            if (indicator.ElementId.Count == 0)
                return;
            if (string.IsNullOrEmpty(indicator.Location))
            {
                MessageBox.Show(string.Format(ODMAManagedArx.LocalizedStrings.DocumentLocationNotDefinedError, Path.GetFileName(indicator.FileName))
                    , ODMAManagedArx.LocalizedStrings.Error
                    , MessageBoxButton.OK
                    , MessageBoxImage.Hand);
                return;
            }
            var pathVar = new StringBuilder(255);
            // A nonzero return from the native lookup is treated as failure to resolve the ODMA
            // id.
            if (odmaClient.NativeMethods.getDocumentPathByOdmaId(indicator.Location, pathVar, 255) != 0)
            {
                MessageBox.Show(string.Format(ODMAManagedArx.LocalizedStrings.DocumentNotFoundError, Path.GetFileName(indicator.FileName))
                    , ODMAManagedArx.LocalizedStrings.Error
                    , MessageBoxButton.OK
                    , MessageBoxImage.Hand);
                return;
            }
            // Both sides are lowercased so the path matches the document name regardless of case.
            string path = pathVar.ToString().ToLower();
            Document doc = null;
            foreach (Document document in Application.DocumentManager)
            {
                // Documents whose window handle is zero are skipped.
                if (IntPtr.Zero != document.Window.Handle && string.Equals(document.Name.ToLower(), path))
                {
                    doc = document;
                    break;
                }
            }
            if (null == doc)
            {
                MessageBox.Show(string.Format(ODMAManagedArx.LocalizedStrings.DocumentNotOpenError, Path.GetFileName(path))
                    , ODMAManagedArx.LocalizedStrings.Error
                    , MessageBoxButton.OK
                    , MessageBoxImage.Hand);
                return;
            }
            if (!doc.IsActive)
            {
                Utils.ActivateDocument(doc.Window.Handle);
                // Activation completes asynchronously, so the loop pumps Windows messages until
                // the document reports it is active. Only then is it made the current document.
                while (!doc.IsActive)
                {
                    System.Windows.Forms.Application.DoEvents();
                };
                Application.DocumentManager.CurrentDocument = doc;
            }
            ObjectId layoutToActivateId = ObjectId.Null;
            try
            {
                // For example, "2A3" parses to 0x2A3 = 675. A parse error or an unknown handle
                // leaves the id Null, which leads to the missing-layout message below.
                var layoutHandle = new Handle(Int64.Parse(indicator.LayoutId, System.Globalization.NumberStyles.HexNumber));
                layoutToActivateId = doc.Database.GetObjectId(false, layoutHandle, 0);
            }
            catch (Exception)
            { }
            if (layoutToActivateId.IsNull)
            {
                MessageBox.Show(LocalizedStrings.MissingLayoutError
                    , LocalizedStrings.Error
                    , MessageBoxButton.OK
                    , MessageBoxImage.Hand);
                return;
            }
            // The document lock is held only while the layout is switched.
            using (var l = doc.LockDocument())
            {
                try
                {
                    LayoutManager.Current.SetCurrentLayoutId(layoutToActivateId);
                }
                catch (Exception)
                {
                    MessageBox.Show(LocalizedStrings.CannotSwitchLayoutError
                        , LocalizedStrings.Error
                        , MessageBoxButton.OK
                        , MessageBoxImage.Hand);
                    return;
                }
            }
            List<ObjectId> objIDsToSelect = new List<ObjectId>();
            // Each handle is resolved separately: a failure is logged and skipped, so only the
            // entities that resolve are selected.
            foreach (string selObjHandleStr in indicator.ElementId)
            {
                try
                {
                    var selObjHandle = new Handle(Int64.Parse(selObjHandleStr, System.Globalization.NumberStyles.HexNumber));
                    var selObjID = doc.Database.GetObjectId(false, selObjHandle, 0);
                    if (!selObjID.IsNull)
                    {
                        objIDsToSelect.Add(selObjID);
                    }
                }
                catch (Exception)
                {
                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "Entity with ID " + selObjHandleStr + " not found");
                }
            }
            if (objIDsToSelect.Count != 0)
            {
                // The resolved entities become the implied selection, which Utils.ZoomObjects is
                // then called to zoom to.
                doc.Editor.SetImpliedSelection(objIDsToSelect.ToArray());
                Utils.ZoomObjects(false);
            }
        }
    }
}
