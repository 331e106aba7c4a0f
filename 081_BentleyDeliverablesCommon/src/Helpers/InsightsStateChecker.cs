/*
 * Asks a remote service whether project insights features are connected for a key. A single lazily
 * created instance holds one HttpClient. Its base address comes from the URL provider resolved out
 * of the shared service container. InsightsEnabled sends an authorized GET relative to that
 * address and blocks until the answer arrives.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.Logging;
using Microsoft.Extensions.DependencyInjection;
using Bentley.ConnectCoreLibs.Providers.Abstractions;

namespace Bentley.Deliverables.Common.Helpers
{
    public class InsightsStateChecker
    {
        private const string c_insightsApiUrl = "ProjectInsightsApi.URL";

        private static InsightsStateChecker s_instance;

        private HttpClient Client { get; }

        public static InsightsStateChecker Instance => s_instance ?? (s_instance = new InsightsStateChecker());

        private InsightsStateChecker()
        {
            Client = new HttpClient
            {
                BaseAddress = ServiceProviderInstance.Instance.GetRequiredService<IBuddiUrlProvider>().GetBuddiUrlSync(c_insightsApiUrl)
            };
            Client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        }

        /// <summary>
        /// Determines if the project insights features are connected for the given key.
        /// </summary>
        public bool InsightsEnabled(string bcKey, string accessToken)
        {
            string path = $"api/v2.0/{bcKey}/Features/IsConnected";
            var request = new HttpRequestMessage(HttpMethod.Get, new Uri(path, uriKind: UriKind.Relative));
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);

            // Running SendAsync on the thread pool and waiting on Result keeps the call
            // synchronous for callers.
            HttpResponseMessage res = Task.Run(() => Client.SendAsync(request)).Result;

            // Anything other than a success status with a body that parses as true or false yields
            // false, for example a 404 or a body of "yes".
            if (res.IsSuccessStatusCode && bool.TryParse(Task.Run(() => res.Content.ReadAsStringAsync()).Result, out bool responseBody))
            {
                return responseBody;
            }

            return false;
        }
    }
}
