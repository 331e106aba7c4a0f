/*
 * Import kinds: transmittal, RFI or correspondence, incoming as 0 to 2 and outgoing as 3 to 5.
 */
namespace Bentley.Deliverables.WebUI.Handlers
{
    internal enum ImportType
    {
        IncomingTransmittal = 0,
        IncomingRfi = 1,
        IncomingCorrespondence = 2,
        OutgoingTransmittal = 3,
        OutgoingRfi = 4,
        OutgoingCorrespondence = 5
    }
}
