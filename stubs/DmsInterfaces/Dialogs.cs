// Stand-in for the DMS client's document dialogs (DmsInterfaces): the client is a host program that cannot be
// had. Each dialog hands its settings to the provider's IDmsUI, which does the choosing.
using System.Collections.Generic;
using DmsApi.Interfaces;
using DmsApi.Storage;

namespace DmsApi.Dialogs
{
    public abstract class IntegrationDialogBase
    {
        protected IntegrationDialogBase(IDmsProvider provider)
        {
            Provider = provider;
        }

        protected IDmsProvider Provider { get; private set; }

        public string Title { get; set; }

        /// <summary>
        /// The user may choose a file outside the DMS
        /// </summary>
        public bool AllowLocal { get; set; }

        /// <summary>
        /// The user may switch to another datasource
        /// </summary>
        public bool AllowDSSwitch { get; set; }

        /// <summary>
        /// Folder the dialog starts in
        /// </summary>
        public Folder Folder { get; set; }

        public abstract DmsDialogResult ShowDialog();
    }

    public class SelectDocumentDialog : IntegrationDialogBase
    {
        public SelectDocumentDialog(IDmsProvider provider) : base(provider)
        {
            SelectedOdmaids = new List<string>();
        }

        public bool MultipleSelection { get; set; }

        public string Filter { get; set; }

        /// <summary>
        /// Open the selected documents read-only (the user may change it in the dialog)
        /// </summary>
        public bool ReadOnly { get; set; }

        public List<string> SelectedOdmaids { get; private set; }

        /// <summary>
        /// Local path of the first selected document
        /// </summary>
        public string SelectedWorkdirPath
        {
            get { return SelectedOdmaids.Count == 0 ? null : Provider.PathFromOdmaId(SelectedOdmaids[0]); }
        }

        public override DmsDialogResult ShowDialog()
        {
            bool readOnly = ReadOnly;
            string folder = Folder.IsNullOrNotDms(Folder) ? null : Folder.OdmaId;
            DmsDialogResult result;
            if (MultipleSelection)
            {
                List<string> selected;
                result = Provider.UI.SelectDocuments(Title, Filter, folder, AllowLocal, AllowDSSwitch, ref readOnly, out selected);
                SelectedOdmaids = selected ?? new List<string>();
            }
            else
            {
                string selected;
                result = Provider.UI.SelectDocument(Title, Filter, folder, AllowLocal, AllowDSSwitch, ref readOnly, out selected);
                SelectedOdmaids = selected == null ? new List<string>() : new List<string>() { selected };
            }
            ReadOnly = readOnly;
            return result;
        }

        /// <summary>
        /// Opens the first selected document outside the storage's parent documents
        /// </summary>
        public DmsDocument OpenSelectedDocumentDetached(OpenDocumentMode mode = OpenDocumentMode.ReadOnly)
        {
            if (SelectedOdmaids.Count == 0) return null;
            return Provider.Storage.OpenDetached(SelectedOdmaids[0], mode);
        }
    }

    public class SaveDocumentDialog : IntegrationDialogBase
    {
        public SaveDocumentDialog(IDmsProvider provider) : base(provider)
        {
        }

        public SaveFormat DefaultFormat { get; set; }

        /// <summary>
        /// Proposed name of the document
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Document saved under another name, if any
        /// </summary>
        public DmsDocument OriginalDocument { get; set; }

        public DmsDocument SavedDocument { get; private set; }

        public override DmsDialogResult ShowDialog()
        {
            string odmaid;
            List<SaveFormat> formats = new List<SaveFormat>();
            if (DefaultFormat != null) formats.Add(DefaultFormat);
            DmsDialogResult result = Provider.UI.SaveAsDocument(Title, OriginalDocument == null ? null : OriginalDocument.OdmaId, formats, DefaultFormat, Name, Folder, out odmaid, true, true, true, AllowDSSwitch, false, null);
            if (result == DmsDialogResult.OK) SavedDocument = DmsDocument.FromOdmaid(Provider, odmaid);
            return result;
        }
    }
}
