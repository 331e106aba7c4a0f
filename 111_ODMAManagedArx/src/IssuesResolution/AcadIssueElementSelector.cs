/*
 * Carries element references between issues and AutoCAD's active drawing. GetSelectionInst writes
 * an indicator string from the drawing's file name, its ODMA id and the handles of preselected
 * objects. SelectElement reads such a string back, turns the handles into ObjectIds and makes them
 * the implied selection. Handles are written with Handle.ToString and parsed as hex, so the two
 * methods must stay in step on that format.
 */
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using ProjectWise.Integrations.Common.IRS;
using static ODMAManagedArx.odmaClient;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace IssuesResolution
{
    /// <summary>
    /// Links issues to drawing elements: the current selection of the active drawing as the indicator of a new
    /// issue, and the selection of the elements that an issue's indicator names
    /// </summary>
    class AcadIssueElementSelector
    {
        public const string IndicatorProperty = "_ItemId";

        public Dictionary<string, object> GetSelectionInst(IssueData issue)
        {
            var data = new Dictionary<string, object>();
            Document doc = Application.DocumentManager.MdiActiveDocument;
            // With no active drawing the caller gets an empty dictionary, without the indicator or
            // container keys.
            if (doc == null) return data;

            var indicator = new ACADIssueIndicator();
            indicator.FileName = doc.Name;
            var odmaId = new StringBuilder(255);
            // Location is set only when the ODMA lookup succeeds; otherwise the indicator carries
            // just the file name.
            if (NativeMethods.GetOdmaIdByLocalPath(doc.Name, odmaId))
                indicator.Location = odmaId.ToString();

            PromptSelectionResult selection = doc.Editor.SelectImplied();
            // ElementId is filled only from a non-empty pickfirst selection made before the call.
            if (selection.Status == PromptStatus.OK && selection.Value.Count > 0)
                indicator.ElementId = selection.Value.GetObjectIds().Select(id => id.Handle.ToString()).ToList();

            data[IndicatorProperty] = indicator.ToString();
            data["_ContainerId"] = Path.GetFileName(doc.Name);
            return data;
        }

        public void SelectElement(IssueData issue)
        {
            object value;
            issue.Instance.properties.TryGetValue(IndicatorProperty, out value);
            var indicatorText = value as string;
            // It returns when the property is missing, is not a string, or is not an AutoCAD
            // indicator.
            if (string.IsNullOrEmpty(indicatorText) || !ACADIssueIndicator.Is(indicatorText)) return;

            Document doc = Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return;

            var ids = new List<ObjectId>();
            foreach (string handle in new ACADIssueIndicator(indicatorText).ElementId)
            {
                long number;
                ObjectId id;
                // Handles that fail to parse, or that no longer exist in this drawing's database,
                // are dropped without error.
                if (long.TryParse(handle, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out number) &&
                    doc.Database.TryGetObjectId(new Handle(number), out id))
                    ids.Add(id);
            }
            doc.Editor.SetImpliedSelection(ids.ToArray());
        }
    }
}
