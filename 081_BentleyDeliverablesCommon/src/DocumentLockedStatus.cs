/*
 * Lists the three lock states a document can be in.
 */
namespace Bentley.Deliverables.Common
{
    public enum DocumentLockedStatus
    {
        Unlocked,
        FinalStatus,
        OutForEditing
    }
}
