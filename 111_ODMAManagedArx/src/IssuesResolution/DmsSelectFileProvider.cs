using System.Collections.Generic;
using System.Linq;
using System.Text;
using IssuesPresentation;
using ODMAManagedArx;
using ODMAManagedArx.Utils;

namespace IssuesResolution
{
    /// <summary>
    /// Picks an issue attachment through the DMS client's document dialog; where the client hands the choice back to
    /// the application, through the local file dialog
    /// </summary>
    public class DmsSelectFileProvider : DefaultSelectFileProvider
    {
        public override string SelectFile(string dialogTitle, string fileTypeName, List<string> allowedExtenstions)
        {
            var filePath = new StringBuilder(255);
            string filter = fileTypeName + "|" + string.Join(";", allowedExtenstions.Select(e => e.StartsWith("*") ? e : "*" + e)) + "||";
            odmaClient.ErrorCodes result = AcadUtils.SelectFileDlg(ref filePath, filter);
            if (result == odmaClient.ErrorCodes.ODMACL_ProcessInApp)
                return base.SelectFile(dialogTitle, fileTypeName, allowedExtenstions);
            return result == odmaClient.ErrorCodes.ODMACL_Success ? filePath.ToString() : null;
        }
    }
}
