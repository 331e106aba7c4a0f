/*
 * Packs a recipient's name, surname, email, company and package id into a JSON string and reads it
 * back. GetString serializes a new instance. GetObject returns an empty instance for null or empty
 * text, and when deserialization throws, it keeps the whole text as the Email.
 */
namespace BTSTypes {
    using Newtonsoft.Json;
    using System;
    using Microsoft.WindowsAzure.Storage.Blob.Protocol;
    using Microsoft.WindowsAzure.Storage.Blob;

    public class ExternalRecipientInfo
    {
        public string Name;
        public string Surname;
        public string Email;
        public string Company;
        public string PackageId;

        /// <summary>
        /// Excluded from the JSON, so it is derived rather than stored; Name "Ann" and Surname
        /// "Lee" give "Ann Lee", while null parts leave just the space.
        /// </summary>
        [JsonIgnore]
        public string FullName => Name + " " + Surname;

        public static string GetString(string name, string surname, string email, string company = null, string packageId = null)
        {
            return JsonConvert.SerializeObject(new ExternalRecipientInfo()
            {
                Name = name,
                Surname = surname,
                Email = email,
                Company = company,
                PackageId = packageId
            });
        }
        
        public static ExternalRecipientInfo GetObject(string info)
        {
            if (string.IsNullOrEmpty(info))
            {
                return new ExternalRecipientInfo();
            }

            try
            {
                return JsonConvert.DeserializeObject<ExternalRecipientInfo>(info);
            }
            catch (Exception)
            {
                return new ExternalRecipientInfo()
                {
                    Email = info,
                };
            }
        }
    }
}
