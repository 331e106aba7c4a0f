/*
 * Holds helpers for history and audit display text. They build a person's display name from first
 * name, surname and email, and format dates in local time. There is also a blank-text check.
 */
using BRIRIBEX.Audit.Info;
using System;
using static BTSTypes.Operations;

namespace Bentley.Deliverables.Gateway.Helpers
{
    internal static class HistoryExtensions
    {
        /// <summary>
        /// With name "N" and surname "S" this gives "N S". With only "S" it gives "S". With no name
        /// but an email, it gives the email. Otherwise it returns name, which may be null or empty.
        /// </summary>
        public static string GetFullName(string name, string surname, string email = null)
        {
            if (!(string.IsNullOrEmpty(name) || string.IsNullOrEmpty(surname)))
            {
                return $"{name} {surname}";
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

        public static string GetFullName(this User account)
            => GetFullName(account.FirstName, account.LastName, account.Email);

        public static string GetFullName(this GetAuditResponse.User account)
            => GetFullName(account.FirstName, account.LastName, account.Email);

        public static string ToAuditDetailsString(this DateTime date, bool dateOnly = false)
        {
            var localDate = date.ToLocalTime();
            // "d" is the culture's short date and "g" its short date plus short time.
            return localDate.ToString(dateOnly ? "d" : "g");
        }

        public static string ToAuditDetailsString(this DateTime date, AuditTrailDetailsContext context, bool dateOnly = false)
        {
            // The context argument is not used.
            return ToAuditDetailsString(date, dateOnly);
        }

        public static bool HasValue(this string value)
        {
            // Null, empty and whitespace-only strings all count as having no value.
            return !string.IsNullOrWhiteSpace(value);
        }
    }
}
