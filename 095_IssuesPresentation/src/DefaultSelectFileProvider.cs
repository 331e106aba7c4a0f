/*
 * The default ISelectFileProvider, which shows the standard open file dialog for one file or, in
 * SelectFiles, for several.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;

namespace IssuesPresentation
{
    /// <summary>
    /// Asks the user for files with the system's open file dialog
    /// </summary>
    public class DefaultSelectFileProvider : ISelectFileProvider
    {
        static OpenFileDialog CreateDialog(string dialogTitle, string fileTypeName, List<string> allowedExtenstions, bool multiselect)
        {
            // Each extension gets a leading * if it lacks one, and all of them join into one
            // filter entry: type "Images" with ".png" and "*.jpg" gives "Images|*.png;*.jpg".
            string patterns = string.Join(";", allowedExtenstions.Select(e => e.StartsWith("*") ? e : "*" + e));
            return new OpenFileDialog { Title = dialogTitle, Filter = fileTypeName + "|" + patterns, Multiselect = multiselect };
        }

        public virtual string SelectFile(string dialogTitle, string fileTypeName, List<string> allowedExtenstions)
        {
            var dialog = CreateDialog(dialogTitle, fileTypeName, allowedExtenstions, false);
            return dialog.ShowDialog() == true ? dialog.FileName : null;
        }

        public virtual List<string> SelectFiles(string dialogTitle, string fileTypeName, List<string> allowedExtenstions)
        {
            var dialog = CreateDialog(dialogTitle, fileTypeName, allowedExtenstions, true);
            // Cancelling gives an empty list rather than null, unlike SelectFile.
            return dialog.ShowDialog() == true ? dialog.FileNames.ToList() : new List<string>();
        }
    }
}
