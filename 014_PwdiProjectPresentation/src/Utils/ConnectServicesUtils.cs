/*
 * Asks a lookup service for an address on a background task. GetUriByBuddi sends a GET to the
 * given URL and reads the body as JSON into BuddiServiceResponse. It returns the string under
 * "url" in the result object, or null otherwise.
 */
using PwdiProjectPresentation.Resources;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using System.Web.Script.Serialization;


namespace PwdiProjectPresentation.Utils
{
    internal class ConnectServicesUtils
    {

        #region BuddiService

        #region BuddiRequestParts
        /// <summary>
        /// Mirrors the JSON reply. The serializer fills these lowercase members from the matching
        /// JSON names, and only result is read.
        /// </summary>
        public class BuddiServiceResponse
        {
            public Dictionary<string, object> request { get; set; }

            public Dictionary<string, object> inputs { get; set; }

            public Dictionary<string,object> result { get; set; }
        }
        #endregion

        /// <summary>
        /// The returned task completes with the URL string or null, and it never blocks the caller.
        /// </summary>
        internal static Task<string>GetUriByBuddi(string buddiRequest)
        {
            return Task<string>.Factory.StartNew(() =>
            {
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(buddiRequest);
                req.Method = "GET";
                req.ContentType = "application/json";

                HttpWebResponse res;

                try
                {
                    res = (HttpWebResponse)req.GetResponse();
                    using (var resStream = res.GetResponseStream())
                    {
                        // A response without a body gives null.
                        if (resStream == null)
                            return null;

                       using (StreamReader reader = new StreamReader(resStream))
                       {
                            String responseFromServer = reader.ReadToEnd();
                            
                            //Deserialize
                            JavaScriptSerializer Serializer = new JavaScriptSerializer();
                            BuddiServiceResponse obj = Serializer.Deserialize<BuddiServiceResponse>(responseFromServer);

                            object urlObj = null;

                            if (obj != null)
                                obj.result.TryGetValue("url", out urlObj);

                            // A "url" value that is not a string, such as a number or nested
                            // object, gives null.
                            if (urlObj is string)
                                return urlObj as string;
                        }
                    }
                }
                catch (WebException ex)
                {
                    // A WebException, such as an HTTP error status, makes the task complete with
                    // null instead of faulting. Other exceptions, such as a JSON parse error,
                    // fault the task.
                    res = (HttpWebResponse)ex.Response;
                }
                return null;

            });
        }
        #endregion

    }
}
