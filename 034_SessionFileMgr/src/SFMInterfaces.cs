using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// The session file manager as its hosts drive it (the CAD integration and, through COM, the native client).
    /// </summary>
    [ComVisible(true)]
    [Guid("2B0E1C54-6F3A-4B7E-9D51-0C6E2A1F7D34")]
    public interface ISessionFileMgr
    {
        void Initialise(InitialiseFlags flags);
        void Uninitialise();
        void AddCommand(ISFMCommand cmd);
        void AddEventHandler(ISFMCommandHandler evh);
        void SetParent(IntPtr hWnd);
        bool SetDocInfoProvider(IDocumentsInfoProvider diprovider);
        void AddManagedDocument(ref Guid documentId);
        void AddManagedDocument(ref Guid documentId, String sCategory, String sMappedID);
        void RemoveManagedDocument(ref Guid documentId);
        void RemoveManagedDocumentCategory(ref Guid documentId, String sCategory);
        String GetMappedDocumentId(ref Guid documentId, String sCategory);
        Guid GetDocumentId(String sCategory, String sMappedID);
        string GetDocumentMIMEtype(ref Guid documentID);
        string GetDocumentFileName(ref Guid documentID);
        void DisableDMSChange();
        void EnableDMSChange();
        void DisableLocalDocumentChange();
        void EnableLocalDocumentChange();
        void Refresh();
        void SetCaption(String sCaption);
        void SelectView(String sViewName);
        void SelectDocument(ref Guid documentID);
        bool IsVisible();
        void Show();
        void Hide();
        void SetApplicationID(string sAppID);
        void AddPreviewProvider(IPreviewProvider prevProvider);
        void UpdateDocumentPreview(Guid documentID);
    }

    /// <summary>
    /// A view (tab) of the session file manager.
    /// </summary>
    [ComVisible(false)]
    public interface ISFMCustomViewNet
    {
        void addCommand(ISFMCommand cmd);
        string getName();
        string getDisplayName();
        Control getControl();
        void setParent(ISessionFileMgrNet sfmv);
        Image getIcon();
        void selectDocument(Guid documentID);
        bool supportsPreview();
        bool IsFiltersSupported();
        void setFilter(string sFilter);
        void Refresh();
    }

    /// <summary>
    /// The preview pane beside the views.
    /// </summary>
    [ComVisible(false)]
    public interface ISFMPreviewNet
    {
        Control getControl();
        void SetSelectedDocument(ISFMDocInfo docinfo);
        void Refresh();
    }

    /// <summary>
    /// The recent documents list.
    /// </summary>
    [ComVisible(false)]
    public interface IRecentList
    {
        void AddDocument(Guid guid, string sODMAID);
        string getDocumentODMAID(Guid guid);
        string getDocumentMIMEtype(Guid guid);
        void UpdateDocumentPreview(Guid documentID);
    }

    /// <summary>
    /// Gives the state and properties of the managed documents.
    /// </summary>
    [ComVisible(true)]
    [Guid("5C7A3E21-94B8-4D0F-8A62-3F1D9B4E6C07")]
    public interface IDocumentsInfoProvider
    {
        void GetDocumentInfo(Guid[] documentGuids, out ISFMDocInfo[] docInfos);
        void GetDocumentReferences(Guid documentGuid, out ISFMRefInfo[] refInfos);
    }

    /// <summary>
    /// Gives a preview bitmap of the documents an application knows.
    /// </summary>
    [ComVisible(true)]
    [Guid("9E4D2B67-1A3C-4F85-B0D9-7C2E5A8F1B43")]
    public interface IPreviewProvider
    {
        bool IsSupportedDocument(string sFilename);
        bool getPreviewBitmap(string sFilename, out IntPtr hBitmap, out IntPtr hPalette);
    }
}
