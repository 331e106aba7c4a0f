/*
 * Wraps string.Format for audit-trail text with string arguments.
 */
namespace Bentley.Deliverables.Gateway.Helpers
{
    internal static class AuditTrailHelpers
    {
        public static string Format(string format, params string[] args)
        {
            return string.Format(format, args);
        }
    }
}
