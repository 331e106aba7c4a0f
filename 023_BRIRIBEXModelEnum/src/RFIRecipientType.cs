/*
 * RFI recipient roles: Responder (1) or Observer (2); 0 names neither.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum RFIRecipientType : int
    {
        Responder = 1,
        Observer = 2
    }
}
