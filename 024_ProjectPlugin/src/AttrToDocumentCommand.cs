/*
 * Revit command that writes project attributes into the active document, but only when that
 * document resolves to a project item whose parent folder is a working folder.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProject;
using PwdiProjectPresentation;
using ProjectPlugin.Utils;

namespace ProjectPlugin
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	[Journaling(JournalingMode.NoCommandData)]
	public class AttrToDocumentCommand : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			using (new ScopesLogger())
			{
				// Without an active document the command does nothing and still reports success.
				if (Application.Instance.UIApp.ActiveUIDocument == null) return Result.Succeeded;
				var projectItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
				var prDoc = Application.Instance.ProjectDocument;

				if (projectItem == null || projectItem.ParentFolder.FolderRole != FolderRole.WorkingFolder)
				{
					// Refusals are reported through the message provider rather than a failed
					// result, so Revit itself shows no error.
					PwdiProjectPresentation.Messages.Ump.Provider.WriteError(LocalizedStrings.AttrToDocumentCommand_Execute_Cannot_update_this_document, true);
					return Result.Succeeded;
				}

				RevitUtils.UpdateAttributes(Application.Instance.UIApp.ActiveUIDocument.Document, projectItem, prDoc, true);
				return Result.Succeeded;
			}
		}
	}
}
