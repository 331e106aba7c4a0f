namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWDocumentDisplayInfo
    {
        /// <summary>
        /// Transmittals list that have the document in their packages 
        /// </summary>
        public PWTransmittalDashboardInfo[] Transmittals;

        /// <summary>
        /// Response list
        /// </summary>
        public PWDocResponse[] Responses;

        public bool WasCanceled;
    }
}
