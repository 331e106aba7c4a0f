// Stand-in for the DMS client's import dialog (DmsInterfaces), added by H17 for the project editor (062): it hands
// its settings to the provider's IDmsUI, which does the choosing.
using DmsApi.Interfaces;

namespace DmsApi.Dialogs
{
    public class ImportDocumentDialog : IntegrationDialogBase
    {
        public ImportDocumentDialog(IDmsProvider provider) : base(provider)
        {
        }

        /// <summary>
        /// The local file to import
        /// </summary>
        public string LocalPath { get; set; }

        /// <summary>
        /// The user may add a comment
        /// </summary>
        public bool AllowComments { get; set; }

        public string NewDocumentOdmaid { get; private set; }

        public override DmsDialogResult ShowDialog()
        {
            string odmaid;
            DmsDialogResult result = Provider.UI.ImportDocument(Title, LocalPath, Folder, out odmaid, true, AllowDSSwitch, AllowComments);
            NewDocumentOdmaid = result == DmsDialogResult.OK ? odmaid : null;
            return result;
        }
    }
}
