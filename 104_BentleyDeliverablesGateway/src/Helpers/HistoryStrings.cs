/*
 * Exposes the project's resource strings under a history-specific type.
 */
namespace Bentley.Deliverables.Gateway.Helpers
{
    internal class HistoryStrings : Properties.Resources
    {
    }
}
