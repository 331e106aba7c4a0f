/*
 * Declares the named choices used across the project model for mappings, repositories, document
 * status, information kinds, roles, disciplines and folder purposes. Most members carry explicit
 * numbers, so moving a member in the list keeps its value. A variable of any of these types that
 * is never assigned holds 0.
 */
namespace PwdiProject
{
    /// <summary>
    /// No member has the value 0, so default(MappingType) matches no name and prints as 0.
    /// </summary>
    public enum MappingType
    {
        DocumentToEnvironment = 1,
        ProjectToDocument = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        PW = 3,
        RevitFile = 4,
        Submittal = 5,
        Environment = 6,
        EnvToProject = 7,
        Project = 8
    }

    /// <summary>
    /// FileName in RepositoryObjectRef gives a file name only for Local, PW and ProjectShare; every
    /// other member yields an empty string. As with MappingType, 0 is not a member.
    /// </summary>
    public enum RepositoryType
    {
        Local = 1,
        PW = 2,
        RevitServer = 3,
        A360 = 4,
        ProjectShare = 5,
        // Members callers name that no first-commit member is, each with a value of its own
        Path = 6,
        File = 7,
        Folder = 8,
        FileBased = 9,
        LocalCache = 10,
        Standard = 11,
        Dgn = 12,
        Cws = 13,
        PwUrl = 14,
        SSCWIP = 15,
        CloudDocument = 16,
        PROJECTWISE_CLOUD = 17,
        ProjectExchange = 18,
        SwUrl = 19
    }

    /// <summary>
    /// Undefined is the 0 default, so a field that is never set reads as Undefined.
    /// </summary>
    public enum Suitability
    {
        Undefined = 0,
        SO = 1,
        S1 = 2,
        S2 = 3,
        S3 = 4,
        S4 = 5,
        D1 = 6,
        D2 = 7,
        D3 = 8,
        D4 = 9,
        A = 10,
        B = 11,
        C = 12,
        AB = 13
    }

    public enum Phase
    {
        Undefined = 0,
        WorkInProgress = 1,
        Shared = 2,
        Published = 3,
        Archive = 4,
        // Members callers name that no first-commit member is, each with a value of its own
        ConstructionDocumentation = 5
    }

    /// <summary>
    /// The first ten members take implicit values 0 to 9 in order, Undefined 0 through
    /// StructurelCalculation 9. The explicit Document = 10 and NativeContent = 11 therefore
    /// continue that run without a gap or a clash.
    /// </summary>
    public enum InformationType
    {
        Undefined,
        Drawing,
        Model3D,
        Model2D,
        ModelRender,
        Visualisation,
        ScheduleOrTable,
        Specification,
        BillOfQuantity,
        StructurelCalculation,
        // Members callers name that no first-commit member is, each with a value of its own
        Document = 10,
        NativeContent = 11
    }

    /// <summary>
    /// Numbering starts at 1, so 0 is not a role; ToString returns the underscored member names
    /// exactly as written.
    /// </summary>
    public enum Role
    {
        Architect = 1,
        Building_Surveyor = 2,
        Civil_Engineer = 3,
        Drainage_Highways_Engineer = 4,
        Electrical_Engineer = 5,
        Facilities_Manager = 6,
        Geographical_and_Land_Surveyor = 7,
        Heating_and_Ventilation_Designer = 8,
        Interior_Designer = 9,
        Client = 10,
        Landscape_Architect = 11,
        Mechanical_Engineer = 12,
        Public_Health_Engineer = 13,
        Quantity_Surveyor = 14,
        Structural_Engineer = 15,
        Town_and_Country_Planner = 16,
        Contractor = 17,
        Subcontractor = 18,
        Specialist_Designer = 19,
        General = 20
    }

    public enum DisciplineType
    {
        Undefined = 0,
        Architecture = 1,
        Structure = 2,
        Mechanical = 3,
        Electrical = 4,
        Other = 5
    }

    public enum Presentation
    {
        Undefined = 0,
        Dimensioning = 1,
        Hatching_and_shading = 2,
        Model_related_elements = 3,
        Plotpaper_related_elements = 4,
        Text = 5
    }

    /// <summary>
    /// Undefined is 0 and Unspecified is the separate value 9, so a comparison against one does not
    /// catch the other.
    /// </summary>
    public enum FolderRole
    {
        Undefined = 0,
        WorkingFolder = 1,
        PublishFolder = 2,
        StandardsFolder = 3,
        BackupFolder = 4,
        ExternalContent = 5,
        ETransmitFolder = 6,
        FamilyPublishFolder = 7,
        FamilySourceFolder = 8,
        // Members callers name that no first-commit member is, each with a value of its own
        Unspecified = 9,
        Folder = 10,
        VirtualFolders = 11,
        eLocationsSet = 12,
        DesignSubfolder = 13,
        Main = 14,
        MainFiles = 15,
        LocalCache = 16,
        Linked = 17,
        Mapped = 18,
        DocRoot = 19,
        Root = 20,
        ProjectWiseFolder = 21,
        StorageFolder = 22,
        BIM360_Publish = 23,
        BIM360_Sheets = 24,
        BySheetsFolder = 25,
        DmsIncoming = 26,
        Exchange = 27,
        ByShotGridFolder = 28,
        DataCardFolder = 29,
        Spatial = 30,
        Cw = 31,
        Local = 32,
        Document = 33,
        Project = 34,
        Models = 35,
        MasterModels = 36,
        ModelSource = 37,
        Drawings = 38,
        Output = 39,
        Publications = 40,
        Renderings = 41,
        Attachments = 42,
        Families = 43
    }
}
