namespace BRIRIBEX.Model.Enum
{
    public enum RFIRecipientType : int
    {
        Responder = 1,
        Observer = 2,

        // names that the transmittal service client (BTSTypes) uses
        Internal = Responder
    }
}
