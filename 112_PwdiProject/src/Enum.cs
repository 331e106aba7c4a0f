namespace PwdiProject
{
    public enum MappingType
    {
        DocumentToEnvironment = 1,
        ProjectToDocument = 2,
        DocumentToEnvironmentMapping = DocumentToEnvironment,
        PW = DocumentToEnvironment,
        ProjectToDocumentMapping = ProjectToDocument,
        RevitFile = ProjectToDocument,
        Submittal = ProjectToDocument,
        DocToEnv = DocumentToEnvironment, Environment = DocumentToEnvironment, EnvToProject = ProjectToDocument, Project = ProjectToDocument
    }

    public enum RepositoryType
    {
        Local = 1,
        PW = 2,
        RevitServer = 3,
        A360 = 4,
        ProjectShare = 5,
        LocalDrive = Local,
        FileSystem = Local,
        LocalFileSystem = Local,
        WindowsFileSystem = Local,
        LOCALDISK = Local,
        Path = Local,
        File = Local,
        Folder = Local,
        ProjectWise = PW,
        Projectwise = PW,
        BentleyProjectWise = PW,
        Pw = PW,
        PwWsg = PW,
        Dms = PW,
        RsDms = PW,
        CW = PW,
        SS4 = PW,
        RealSite = PW,
        A360Dms = A360,
        ProjectShareWsg = ProjectShare,
        ProjectShareCloud = ProjectShare,
        FileBased = Local, UserLocal = Local, LocalCache = Local, Standard = Local, DMS = PW, Dgn = PW, Cws = PW, PwUrl = PW, SSCWIP = PW, Cloud = A360, CloudDocument = A360, PROJECTWISE_CLOUD = ProjectShare, ProjectExchange = ProjectShare, SwUrl = ProjectShare
    }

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
        AB = 13,
        eUndefined = Undefined,
        eS0 = SO,
        eS1 = S1,
        eS2 = S2,
        eS3 = S3,
        eS4 = S4,
        eD1 = D1,
        eD2 = D2,
        eD3 = D3,
        eD4 = D4,
        eA = A,
        eB = B,
        eC = C,
        eAB = AB
    }

    public enum Phase
    {
        Undefined = 0,
        WorkInProgress = 1,
        Shared = 2,
        Published = 3,
        Archive = 4,
        ConstructionDocumentation = WorkInProgress
    }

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
        eUndefined = Undefined,
        eDrawing = Drawing,
        eModel3D = Model3D,
        eModel2D = Model2D,
        eModelRender = ModelRender,
        eVisualisation = Visualisation,
        eScheduleOrTable = ScheduleOrTable,
        eSpecification = Specification,
        eBillOfQuantity = BillOfQuantity,
        eStructureCalculation = StructurelCalculation,
        Document = Model3D,
        NativeContent = Model3D
    }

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
        General = 20,
        BuildingSurveyor = Building_Surveyor,
        CivilEngineer = Civil_Engineer,
        DrainageHighwaysEngineer = Drainage_Highways_Engineer,
        ElectricalEngineer = Electrical_Engineer,
        FacilitiesManager = Facilities_Manager,
        GeographicalAndLandSurveyor = Geographical_and_Land_Surveyor,
        HeatingAndVentilationDesigner = Heating_and_Ventilation_Designer,
        InteriorDesigner = Interior_Designer,
        LandscapeArchitect = Landscape_Architect,
        MechanicalEngineer = Mechanical_Engineer,
        PublicHealthEngineer = Public_Health_Engineer,
        QuantitySurveyor = Quantity_Surveyor,
        StructuralEngineer = Structural_Engineer,
        TownAndCountryPlanner = Town_and_Country_Planner,
        SpecialistDesigner = Specialist_Designer
    }

    public enum DisciplineType
    {
        Undefined = 0,
        Architecture = 1,
        Structure = 2,
        Mechanical = 3,
        Electrical = 4,
        Other = 5,
        eUndefined = Undefined,
        eARCHITECTURE = Architecture,
        eSTRUCTURE = Structure,
        eMECHANICAL = Mechanical,
        eELECTRICAL = Electrical,
        eOTHER = Other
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
        _Undefined = Undefined,
        Unspecified = Undefined,
        Folder = Undefined,
        VirtualFolders = Undefined,
        eLocationsSet = Undefined,
        WorkInProgress = WorkingFolder,
        eWorking = WorkingFolder,
        Design = WorkingFolder,
        DesignSubfolder = WorkingFolder,
        Main = WorkingFolder,
        MainFiles = WorkingFolder,
        LocalCache = WorkingFolder,
        Linked = WorkingFolder,
        Mapped = WorkingFolder,
        DocRoot = WorkingFolder,
        Root = WorkingFolder,
        ProjectWiseFolder = WorkingFolder,
        StorageFolder = WorkingFolder,
        Publish = PublishFolder,
        ePublish = PublishFolder,
        BIM360_Publish = PublishFolder,
        BIM360_Sheets = PublishFolder,
        BySheetsFolder = PublishFolder,
        DmsIncoming = PublishFolder,
        Standards = StandardsFolder,
        eStandards = StandardsFolder,
        eBackup = BackupFolder,
        _Content = ExternalContent,
        eXrefExternal = ExternalContent,
        Exchange = ExternalContent,
        ETransmit = ETransmitFolder,
        eETransmit = ETransmitFolder,
        FamilyPublish = FamilyPublishFolder,
        eFamilyPublish = FamilyPublishFolder,
        ByShotGridFolder = FamilyPublishFolder,
        eFamilySource = FamilySourceFolder,
        Default = Undefined, DataCardFolder = Undefined, Spatial = Undefined, Cw = WorkingFolder, WORKING = WorkingFolder, Local = WorkingFolder, Document = WorkingFolder, Project = WorkingFolder, Models = WorkingFolder, MasterModels = WorkingFolder, ModelSource = WorkingFolder, Drawings = PublishFolder, Output = PublishFolder, Publications = PublishFolder, Renderings = PublishFolder, STANDARD = StandardsFolder, Attachments = ExternalContent, Families = FamilyPublishFolder
    }
}
