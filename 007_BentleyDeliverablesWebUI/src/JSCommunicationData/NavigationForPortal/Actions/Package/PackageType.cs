/*
 * Package kinds: Transmittal, Rfi or GeneralCorrespondence, with Unknown as zero.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package
{
    public enum PackageType
    {
        Unknown = 0,
        Transmittal,
        Rfi,
        GeneralCorrespondence

    }
}
