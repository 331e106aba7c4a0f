using System;
using BTSTypes = BRIRIBEX.Model.Types;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal static class HistoryExtensions
    {
        public static string GetFullName(string name, string surname, string email = null)
        {
            if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(surname))
            {
                return string.Format("{0} {1}", name, surname);
            }
            if (!string.IsNullOrEmpty(surname))
            {
                return surname;
            }
            if (string.IsNullOrEmpty(name) && email != null)
            {
                return email;
            }
            return name;
        }

        public static string GetFullName(this BRIRIBEX.Audit.Info.User account)
        {
            return GetFullName(account.FirstName, account.LastName, account.Email);
        }

        public static string GetFullName(this BTSTypes.Operations.GetAuditResponse.User account)
        {
            return GetFullName(account.FirstName, account.LastName, account.Email);
        }

        /// <summary>
        /// Convert <see cref="DateTime"/> to a string specifically for display in the Audit Trail details.
        /// </summary>
        /// <param name="dateOnly">
        /// True to output date only. Otherwise, output date and time.
        /// </param>
        public static string ToAuditDetailsString(this DateTime date, bool dateOnly = false)
        {
            DateTime dateTimeInLocalTime = date.ToLocalTime();

            return dateTimeInLocalTime.ToString(dateOnly ? "d" : "g"); // Short/General Date/time format
        }

        /// <summary>
        /// Convert <see cref="DateTime"/> to a string specifically for display in the Audit Trail details.
        /// </summary>
        /// <param name="dateOnly">
        /// True to output date only. Otherwise, output date and time.
        /// </param>
        public static string ToAuditDetailsString(this DateTime date, AuditTrailDetailsContext context, bool dateOnly = false)
        {
            return date.ToAuditDetailsString(dateOnly);
        }

        /// <summary>
        /// Determines if string has a value, in which case it's not null and contains more than white space.
        /// </summary>
        /// <param name="value"> String value. </param>
        /// <returns> True if string has a value; otherwise, false. </returns>
        public static bool HasValue(this string value)
        {
            return !String.IsNullOrWhiteSpace(value);
        }
    }

    internal static class AuditTrailHelpers
    {
        public static string Format(string format, params string[] args)
        {
#pragma warning disable CA1305 // Specify IFormatProvider
            return string.Format(format, args);
#pragma warning restore CA1305 // Specify IFormatProvider
        }
    }
}
