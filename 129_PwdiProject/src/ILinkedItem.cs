/*
 * Read-only view of a linked path plus the IsPwMapped and IsProjectShareMapped flags.
 */
namespace PwdiProject
{
    public interface ILinkedItem
    {
        string LinkedPath { get; }
        bool IsPwMapped { get; }
        bool IsProjectShareMapped { get; }
    }
}
