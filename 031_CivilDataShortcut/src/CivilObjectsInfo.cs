namespace CivilDataShortcut
{
    public enum AlignmentType
    {
        Undefined, Centerline, Offset, CurbReturn, Rail, Misc
    }
    public enum DataShortcutType
    {
        Undefined, Alignments, PipeNetworks, PressurePipeNetworks, Profiles, Surfaces, ViewframeGroups, Corridors, SampleLineGroups
    }

    public enum UseToMatch
    {
        HandleOrName, NameOnly, HandleOnly
    }
}
