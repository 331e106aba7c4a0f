/*
 * Kinds of import warning, numbered from 1, so zero names no member.
 */
namespace Bentley.Deliverables.WebUI
{
    public enum ImportWarningType
    {
        FinalStatus = 1,
        LockedVersion = 2,
        LockedFile = 3,
        Conflict = 4
    }
}
