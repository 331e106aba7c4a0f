namespace Bentley.CONNECT.Analytics.ServiceConfigLib
    {
    using System;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Holds account-specific authentication for a cloud service
    /// </summary>
    public class ServiceAuthentication
        {
        /// <summary>
        /// Does not handle encryption of data. 
        /// </summary>
        /// <param name="uri">Cloud Service Uri</param>
        /// <param name="account">Cloud Service Account</param>
        /// <param name="token">Secret</param>
        public ServiceAuthentication(Uri uri, string account, string token )
            {
            Uri = uri;
            Account = account;
            Token = token;

            var x = new
                {
                Account,
                Token
                };

            string json = JsonConvert.SerializeObject(x, Formatting.Indented);
            Evidence = ConfiguredUploadSource.ProtectData(json);
            }

        /// <summary>
        /// Does handle encrypted data.
        /// </summary>
        /// <param name="uri">Cloud Service Uri</param>
        /// <param name="evidence">Protected string</param>
        public ServiceAuthentication(Uri uri, string evidence)
            {
            Uri = uri;
            Evidence = evidence;

            var raw = ConfiguredUploadSource.UnprotectData(evidence);
            var jObj = JObject.Parse(raw);

            Account = jObj["Account"].ToObject<string>();
            Token = jObj["Token"].ToObject<string>();            
            }

        /// <summary>
        /// Cloud Service uri
        /// </summary>
        public Uri Uri { get; private set; }

        /// <summary>
        /// Cloud Service account
        /// </summary>
        public string Account { get; private set; }

        /// <summary>
        /// Cloud Service authentication token (or so-called password/secret)
        /// </summary>
        public string Token { get; private set; }

        /// <summary>
        /// A string with >= 1 key/value pairs stored in JSON format that is encrypted with DPAPI.  
        /// </summary>
        public string Evidence { get; private set; }
        }
    }
