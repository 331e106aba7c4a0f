/*
 * Navigation actions received from the JS app: draft, incoming and outgoing correspondence, RFI
 * and transmittal as 1 to 9, the package list as 10, other URLs as 20.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal
{
    public enum ActionType
    {
        Unknown = 0,
        DraftCorrespondence = 1,
        IncomingCorrespondence = 2,
        OutgoingCorrespondence = 3,
        DraftRfi = 4,
        IncomingRfi = 5,
        OutgoingRfi = 6,
        DraftTransmittal = 7,
        IncomingTransmittal = 8,
        OutgoingTransmittal = 9,
        PackageList = 10,
        OtherUrl = 20
    }
}
