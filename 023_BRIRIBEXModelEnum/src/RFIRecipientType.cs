namespace BRIRIBEX.Model.Enum
{
    public enum RFIRecipientType : int
    {
        Responder = 1,
        Observer = 2,

        // names that the transmittal service client (BTSTypes) uses
        Internal = Responder,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Main = Responder,
        Primary = Responder,
        CC = Observer,
    }
}
