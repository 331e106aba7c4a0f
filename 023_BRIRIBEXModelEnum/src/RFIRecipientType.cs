namespace BRIRIBEX.Model.Enum
{
    public enum RFIRecipientType : int
    {
        Responder = 1,
        Observer = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        Internal = 3,
        Main = 4,
        Primary = 5,
        CC = 6
    }
}
