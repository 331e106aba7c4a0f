/*
 * Resolves a service address through a discovery endpoint. GetUriByBuddi sends a GET to the given
 * request string on a background task, reads the JSON body and returns the string stored under
 * result.url. BuddiUrl supplies the base address, from which callers build the full request string
 * themselves. A WebException and a response without a string url both complete the task with null.
 */
using System;
using System.Net;
using System.IO;
using System.Web.Script.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading.Tasks;

namespace PwdiProjectPresentation.Utils
{
    class ConnectServicesUtils
    {
        /// <summary>
        /// Address of the service discovery (setting: environment variable CONNECT_BUDDI_URL)
        /// </summary>
        internal static string BuddiUrl => System.Environment.GetEnvironmentVariable("CONNECT_BUDDI_URL") ?? "https://buddi.bentley.com";

        /// <summary>
        /// Shape of the discovery reply. The lowercase property names match the JSON keys that
        /// JavaScriptSerializer binds to, and each section stays a loose key-value map.
        /// </summary>
        public class BuddiServiceResponse
        {
            public Dictionary<string, object> request { get; set; }
            public Dictionary<string, object> inputs { get; set; }
            public Dictionary<string, object> result { get; set; }
        }

        internal static Task<string> GetUriByBuddi(string buddiRequest)
        {
            // StartNew runs the blocking GetResponse off the caller's thread; awaiting the task or
            // reading Result yields the url or null.
            return Task.Factory.StartNew(() => 
            {
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(buddiRequest);
                httpWebRequest.Method = "GET";
                httpWebRequest.ContentType = "application/json";
                
                try
                {
                    Stream responseStream = ((HttpWebResponse)httpWebRequest.GetResponse()).GetResponseStream();
                    try
                    {
                        if (responseStream == null)
                        {
                            return null;
                        }

                        using (StreamReader responseReader = new StreamReader(responseStream))
                        {
                            // The reader now owns the stream and disposes it when the using block
                            // ends, so the local is cleared to keep the finally block from
                            // disposing it a second time.
                            responseStream = null;
                            String json = responseReader.ReadToEnd();
                            JavaScriptSerializer javaScriptSerializer = new JavaScriptSerializer();
                            BuddiServiceResponse serviceResponse = javaScriptSerializer.Deserialize<BuddiServiceResponse>(json);
                            Object url = null;
                            serviceResponse?.result.TryGetValue("url", out url);
                            // A url that is missing, or present but not a string, leaves the block
                            // and returns null below.
                            if (url is string)
                            {
                                return url as string;
                            }
                        }
                    }
                    finally
                    {
                        responseStream?.Dispose();
                    }
                }
                catch (WebException ex)
                {
                    HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                    return null;
                }

                return null;
            } );
        }
    }
}
