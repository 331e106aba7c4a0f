/*
 * Two request kinds, CheckReact (1) and Cancel (2); 0 is unnamed.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ServiceCommunicatorRequestType : int
    {
        CheckReact = 1,
        Cancel = 2
    }
}
