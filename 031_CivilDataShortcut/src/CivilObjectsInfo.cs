namespace CivilDataShortcut
{
    public enum AlignmentType
    {
        Undefined, Centerline, Offset, CurbReturn, Rail, Misc
    }
    public enum DataShortcutType
    {
        Undefined, Alignments, PipeNetworks, PressurePipeNetworks, Profiles, Surfaces, ViewframeGroups, Corridors, SampleLineGroups,
        // kinds the project editor (062) shows beside the shortcut types: the project node and other Civil objects
        CivilProject, Feature, Mass, MaterialList, SuperElevation, SubAssembly, CrossSection,
        SuperelevationAOR, MassHaulDiagram, MassHaulPushHaulLine, Model // 082 colours these
    }

    public enum UseToMatch
    {
        HandleOrName, NameOnly, HandleOnly
    }
}
