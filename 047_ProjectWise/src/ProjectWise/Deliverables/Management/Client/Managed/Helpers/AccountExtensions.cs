/*
 * Builds a user's display name from first and last names, returning the email instead when that
 * combined name has no value; the UserInfo overload just forwards its three fields.
 */
using ProjectWise.BtsBridge.ColumnHandlers;
using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers 
{
    internal static class AccountExtensions
    {
        public static string GetDisplayName(this UserInfo userInfo)
        {
            return GetDisplayName(userInfo.FirstName, userInfo.LastName, userInfo.Email);
        }

        public static string GetDisplayName(string firstName, string lastName, string email)
        {
            var fullName = HistoryExtensions.GetFullName(firstName, lastName, null);
            if (!fullName.HasValue()) return email;
            return fullName;
        }
    }
}
