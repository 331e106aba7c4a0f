/*
 * Holds a transmittal purpose: Id, eBUri, name, acknowledgement and response flags, and its
 * responses.
 */
namespace TransmittalTypes
{
    public class TransmittalPurpose
    {
        #region Variables

        public System.Guid Id;

        public string eBUri;

        public string Name;

        public bool isAckRequired;

        public bool isResponseRequired;

        public TransmittalResponse[] Responses;
        #endregion
    }
}
