/*
 * Formats names and dates for audit history text. It also reads external recipient records that
 * may be stored either as JSON or as a bare email string.
 */
using System;
using System.Resources;
using BRIRIBEX.Audit;
using ProjectWise;
using ProjectWise.Managed.API;
using Newtonsoft.Json;
using BTSTypes;
using BRIRIBEX.Model.Enum;
using BRIRIBEX.Audit.Client;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;

namespace TransmittalLib.Helpers
{
    /// <summary>
    /// Adds no members; it exposes the inherited resource strings under this name.
    /// </summary>
    internal class HistoryStrings : Resources
    {
    }

    internal static class HistoryExtensions
    {
        /// <summary>
        /// Joins both parts with a space when both are non-empty. Otherwise it returns the surname
        /// if present, else the name, which may itself be null or empty. For example, ("Ann", "")
        /// gives "Ann" and ("", "Lee") gives "Lee".
        /// </summary>
        public static string GetFullName(string name, string surname)
        {
            if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(surname))
                return string.Format("{0} {1}", name, surname);
            else if (!string.IsNullOrEmpty(surname))
                return surname;
            else
                return name;
        }

        /// <summary>
        /// Unlike the string overload, FullName always inserts the space, even when one part is
        /// empty.
        /// </summary>
        public static string GetFullName(this ExternalRecipientInfo account)
        {
            return account.FullName;
        }

        public static string GetFullName(this PackageRecipient account)
        {
            return GetFullName(account.Name, account.Surname);
        }

        /// <summary>
        /// Converts to local time and formats with the current culture: "d" gives the short date,
        /// and "g" gives the short date plus the short time.
        /// </summary>
        public static string ToAuditDetailsString(this DateTime date, AuditTrailDetailsContext context, bool dateOnly = false) 
        {
            var orig = date.ToLocalTime();
            return orig.ToString(dateOnly ? "d" : "g");
        }
    }

    public class ExternalRecipientInfo
    {
        public string Name;
        public string Surname;
        public string Email;
        public string Company;
        public string PackageId;

        [JsonIgnore]
        public string FullName { get { return string.Format("{0} {1}", Name, Surname); } }

        /// <summary>
        /// Null or empty input gives an empty record. Text that fails to parse as JSON is kept as
        /// the Email of an otherwise empty record.
        /// </summary>
        public static ExternalRecipientInfo GetObject(string info)
        {
            if (string.IsNullOrEmpty(info))
                return new ExternalRecipientInfo();
            try
            {
                var r = JsonConvert.DeserializeObject<ExternalRecipientInfo>(info);
                return r;
            }
            catch
            {
                return new ExternalRecipientInfo { Email = info };
            }
        }
    }
}
