/*
 * Holds one transmittal response: Id, eBUri, name and PWResponseType.
 */
namespace TransmittalTypes
{
    public class TransmittalResponse
    {
        #region Variables
        public System.Guid Id;

        public string eBUri;

        public string Name;

        public PWResponseType Type;
        #endregion
    }
}
