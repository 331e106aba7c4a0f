using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    /// <summary>
    /// Returns transmittals containing given document, and all responses to that document
    /// </summary>
    public class PWDocumentDisplayInfo
    {
        public PWTransmittalDashboardInfo[] Transmittals;
        public PWDocResponse[] Responses;

        public bool WasCanceled;
    }
}
