/*
 * Builds a user's display name from first and last name, falling back to the email address when
 * the combined full name comes back empty.
 */
namespace Bentley.Deliverables.Gateway.Helpers
{
    internal static class AccountExtensions
    {
        public static string GetDisplayName(this BTSTypes.UserInfo userInfo)
        {
            return GetDisplayName(userInfo.FirstName, userInfo.LastName, userInfo.Email);
        }

        public static string GetDisplayName(string firstName, string lastName, string email)
        {
            string fullName = HistoryExtensions.GetFullName(firstName, lastName);

            // HasValue decides the fallback, so a user with no usable name parts is shown by
            // email.
            if (!fullName.HasValue())
                return email;

            else
                return fullName;
        }
    }
}
