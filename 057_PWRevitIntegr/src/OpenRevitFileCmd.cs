// The Execute half of OpenRevitFileCmd (004 held it, in a file of classes 057 holds newer) and OpenDocumentFromPW,
// whose body was native and is in no copy: the host's Open taken over, the model is picked in the data source,
// copied out and opened in the host.
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    public partial class OpenRevitFileCmd
    {
        public override Result Execute()
        {
            DS.OpenResults openResult;

            // Until opened, wait.
            while ((openResult = OpenDocumentFromPW(null)) == DS.OpenResults.Blocked)
            {

            }

            return Result.Succeeded;
        }

        /// <summary>The file filter of the open dialog for this command's dialog type.</summary>
        protected string GetOpenDlgFilter()
        {
            string project = DS.LocalizedStrings.ProjectDescr + " (*" + Constants.ProjectFileExtension + ")";
            string family = DS.LocalizedStrings.FamilyTemplateDescr + " (*" + Constants.FamilyFileExtension + ")";
            string template = DS.LocalizedStrings.TemplateDescr + " (*" + Constants.ProjectTemplateFileExtension + ")";
            switch (GetOpenDlgType())
            {
                case DS.OpenDlgType.Project: return project;
                case DS.OpenDlgType.Family: return family;
                default: return project + ";" + family + ";" + template;
            }
        }

        /// <summary>Opens a model from the data source (the open dialog when no path is given): copied out to the
        /// working directory and opened in the host. A model the client cannot reach goes through the host's own
        /// Open.</summary>
        internal DS.OpenResults OpenDocumentFromPW(string sFilePath)
        {
            DS.DsDocument oDoc = null;
            DS.ErrStatus res;
            if (string.IsNullOrEmpty(sFilePath))
                res = DS.DocStorage.Instance.OpenFileDialog(ref oDoc, false, DS.LocalizedStrings.GeneralDlgTitle, GetOpenDlgFilter());
            else
                res = DS.DocStorage.Instance.PrepareFileForOpening(sFilePath, Utils.GetDocumentTypeByPath(sFilePath), ref oDoc, false, false, true);

            switch (res)
            {
                case DS.ErrStatus.OK:
                    m_sFilePathToOpen = oDoc.AppFilePath;
                    RevitPlugin.Instance.DocumentCreatedFromOpenEvent = oDoc;
                    RevitPlugin.Instance.OpenFirstTime = false;
                    try
                    {
                        RevitPlugin.Instance.GetUIApplication().OpenAndActivateDocument(m_sFilePathToOpen);
                    }
                    finally
                    {
                        RevitPlugin.Instance.OpenFirstTime = true;
                    }
                    if (!RevitPlugin.Instance.IsLastOpenOperationSuccessful)
                        return DS.OpenResults.Failed;
                    return DS.OpenResults.Opened;
                case DS.ErrStatus.OpenFromDisk:
                    RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = true;
                    DoStdCommandHandling();
                    RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = false;
                    return DS.OpenResults.Opened;
                case DS.ErrStatus.Cancel:
                    return DS.OpenResults.Cancelled;
                default:
                    return DS.OpenResults.Failed;
            }
        }
    }
}
