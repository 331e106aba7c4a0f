using DmsApi;
using DmsApi.Dialogs;
using Microsoft.Win32;

namespace PwdiProjectPresentation
{
	/// <summary>
	/// Utitily functions regarding DMS documents
	/// </summary>
    public class DocumentUtils
    {
        /// <summary>
        /// Select a location in DMS to store and return the file path of local caching
        /// </summary>
        /// <param name="name">suggested file name (without extension)</param>
        /// <param name="ext">extension</param>
		/// <param name="descrtiption">description of extension</param>
        /// <param name="odmaid">DMS document id of savedocument</param>
        /// <returns>path of locally stored document
        /// NULL aborted to select a location</returns>
        public static string SelectDocumentDestination(string name, string ext, string descrtiption, out string odmaid)
		{
			odmaid = "";
			var expression = "." + ext;
            var fileName = name + expression;

			var saveDialog = new SaveDocumentDialog(PwdiProjectPresentationDms.Dms.Provider)
			{
				AllowLocal = true,
				AllowDSSwitch = true,
				DefaultFormat = SaveFormat.FromExtension(expression),
				Name = fileName
			};

			var dialogResult = saveDialog.ShowDialog();
			if (dialogResult == DmsDialogResult.OK)
			{
				odmaid = saveDialog.SavedDocument.OdmaId;
                return saveDialog.SavedDocument.WorkDirFilePath;
            }

            if (dialogResult == DmsDialogResult.FromDisk)
            {
                var saveFileDialog = new SaveFileDialog
                {
                    FileName = fileName,
                    DefaultExt = ext,
                    Filter = descrtiption + string.Format(" (.{0})|*.{0}", ext)
                };

                var result = saveFileDialog.ShowDialog();
                if (result == true)
                    return saveFileDialog.FileName;
            }

            return null;
        }

        /// <summary>
        /// Select a document in DMS and return the local location
        /// </summary>
        /// <param name="title">title of dialog</param>
        /// <param name="ext">extension</param>
		/// <param name="descrtiption">description of extension</param>
		/// <param name="odmaid">DMS document id of opened document</param>
		/// <param name="readOnly">open readonly</param>
        /// <returns>path of local cached document
        /// NULL aborted to select a location</returns>
        public static string SelectDocument(string title, string ext, string descrtiption, out string odmaid, bool readOnly = true)
		{
			odmaid = "";
            var selectDialog = new SelectDocumentDialog(PwdiProjectPresentationDms.Dms.Provider)
			{
				MultipleSelection = false,
				AllowLocal = true,
				AllowDSSwitch = true,
				ReadOnly = readOnly,
				Title = title,
				Filter = string.Format("*.{0}|*.{0}||", ext)
			};

			var dialogResult = selectDialog.ShowDialog();
			if (dialogResult == DmsDialogResult.OK)
			{
				odmaid = selectDialog.SelectedOdmaids[0];
                if (readOnly)
                    PwdiProjectPresentationDms.Dms.Provider.Document.UpdateLocalCopy(odmaid, UpdateDocumentFlags.CheckFileChanges, out string oDoc);
                else
                    PwdiProjectPresentationDms.Dms.Provider.Document.Lock(odmaid);

                return selectDialog.SelectedWorkdirPath;
			}

            if (dialogResult == DmsDialogResult.FromDisk)
            {
                var openFileDialog = new OpenFileDialog
                {
                    DefaultExt = ext,
                    Multiselect = false,
                    ReadOnlyChecked = readOnly,
                    Title = title,
                    Filter = descrtiption + string.Format("|*.{0}", ext)
                };

                var result = openFileDialog.ShowDialog();
                if (result == true)
                    return openFileDialog.FileName;
            }

            return null;
        }
    }
}
