using PWIntegratorNet;

namespace DS
{
    public enum ARecType
    {
        None = 0,
        SaveToCF = 1,
        LoadFromCF = 2,
        CreateLC = 3,
        CreateCF = 4,
    };

    public enum ErrStatus
    {
        OK = 0,
        Cancel = 1,
        OpenFromDisk = 2,
        Fail = 3,
        NotConnected = 4,
        // forms the Revit add-in names that no version holds
        ErrStatus_Undefined = 5,
        Explore = 6,
        ES_NotOpen = 7,
        DocNotFound = 8,
        OK_CANCELLED = 9,
        CouldNotSaveLocalPermisionFile = 10,
    }

    public enum OpenDlgType
    {
        All = 0,
        Family = 1,
        Project = 2
    }

    public enum NotificationPriority
    {
        unknown = -1,
        verylow = 0,
        low = 1,
        normal = 2,
        abovenormal = 3,
        high = 4,
        highest = 5,
    };

    public interface INotificationWindow
    {
        void WriteNotification(string str, string caption, NotificationPriority priority);

        void HideNotification();
    }

    public enum DocType
    {
        Unknown = 0,
        Project = 1,
        ProjTemplate = 2,
        Family = 3,
        FamilyTemplate = 4,
        CentralFile = 5,
        LocalCopy = 6,
        ConceptualMass = 7,
        TitleBlock = 8,
        AnnotationSymbol = 9,
        BuildingComp = 10,
        IFC = 11,
        ///From Revit 2014 on: Import Family Library
        FamilyLib = 12,
        ///From Revit 2014 on: Import Group Library
        GroupLib = 13,
        ///From Revit 2014 on: Import 2D Views
        ViewLib = 14,
        RVTLink = 15,
        CADLink = 16,
        MarkupLink = 17,
        Block = 18,
        ///<summary>Allow decision</summary>
        Permission = 19,
        ///<summary>Raster image</summary>
        Image = 20,
        /// <summary>
        /// Export Layers
        /// </summary>
        ExportLayers = 21,
        ///<summary>decal</summary>
        Decal = 22,
        /// <summary>
        /// text file
        /// </summary>
        TextFile = 23,
        /// <summary>
        /// Import from lintyps file
        /// </summary>
        LinetypesFile = 24,
        PatternsFile = 25,
        LibraryFile = 26,
        RevitType = 27,
        ImportView2D = 28,
        GbXML = 29,
        DGNSeed = 30,
        ImportIFC = 31,
        PDF = 32,
        // forms the Revit add-in names that no version holds
        Other = 33,
        Unsupported = 34,
        FamilyProject = 35,
        dtServerCopy = 36,
        dtFromServerCausedCopy = 37,
        dtSelfHandled = 38,
        dtServerSelfHandled = 39,
        WSL = 40,
        WSLE = 41
    };

    public enum PermResult
    {
        AllowOpenIgnoreClose,
        AllowOpenNotifyClose,
        DenyOpen,
    };

    public enum SelectFileDialogFlags
    {
        /// <summary>show or do not show read only checkbox</summary>
        DisableReadonlyCheckBox = 0x02,
        /// <summary>Do not provide open from disk button</summary>
        NoOpenFromDiskButton = 0x100,
    };

    public interface ICustomPropertyPage
    {
        void InitializeControl();
        void SaveChanges();
        void ApplyChanges();
        string TabName { get; }
        System.Windows.Forms.Control PropertyPageControl { get; }
    }
}

namespace DS
{
    /// <summary>How an open from the data source ended (the Revit add-in's open commands; in no version).</summary>
    public enum OpenResults
    {
        Opened = 0,
        Cancelled = 1,
        Failed = 2,
        Blocked = 3
    }
}
