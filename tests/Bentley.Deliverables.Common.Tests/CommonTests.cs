/*
 * Tests the feature settings read through RegistryConfigHarvester and the localized text given to
 * native code. Setting lookups are checked for precedence of project over general and of one hive
 * over the other. Feature states are checked for on, off, fallback and caching. The insights check
 * is followed as it finds its service through a URL lookup. The nested Registry answers
 * GetRegistryValue from a dictionary instead of the machine's registry, so each test decides
 * exactly which values the harvester may see.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Helpers;
using Bentley.Deliverables.Common.Lang;
using Bentley.Deliverables.Tests;
using Xunit;

namespace Bentley.Deliverables.Common.Tests
{
    public class CommonTests
    {
        /// <summary>Settings as the registry would give them, for the keys the test sets.</summary>
        private class Registry : RegistryConfigHarvester
        {
            /// <summary>
            /// A key is the full key path, then "|", then the value name; an empty value name gives
            /// a key ending in "|", as the feature states use. Lookups ignore case.
            /// </summary>
            public Dictionary<string, object> Values { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

            public override object GetRegistryValue(string path, string setting, object defaultValue)
            {
                // Any key not set returns the caller's default, so an absent hive or project reads
                // as unset.
                return Values.TryGetValue(path + "|" + setting, out object value) ? value : defaultValue;
            }
        }

        /// <summary>
        /// The key under which each feature has its own subkey; the tests put a hive in front and a
        /// feature name, and optionally a project Guid, after it.
        /// </summary>
        private const string Features = @"Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Features\";

        [Fact]
        public void TheInsightsCheckFindsItsServiceThroughTheUrlSettingAndAsksWithTheToken()
        {
            using (var server = new LocalHttpServer())
            {
                // The lookup for ProjectInsightsApi.URL in region 3 answers with the server's own
                // insights/ address, and IsConnected for bc-1 answers "true"; every other path
                // gets 404, so bc-2 is expected to read as not enabled.
                server.Respond = r => r.Path.StartsWith("/WebService/GetUrl?url=ProjectInsightsApi.URL&region=3")
                    ? Tuple.Create(200, LocalHttpServer.BuddiAnswer(server.BaseUri + "insights/"))
                    : r.Path == "/insights/api/v2.0/bc-1/Features/IsConnected" ? Tuple.Create(200, "true") : Tuple.Create(404, "");
                var registry = new Registry();
                registry.Values[@"HKEY_CURRENT_USER\" + Features + @"Buddi\" + "|Uri"] = server.BaseUri.AbsoluteUri;
                // The lookup is only answered when region=3 is in the request, so the region code
                // must be read from the machine hive.
                registry.Values[@"HKEY_LOCAL_MACHINE\" + Features + @"BuddiRegionCode\" + "|RegionCode"] = "3";
                // From here on FeatureConfiguration reads through this harvester, which is where
                // InsightsStateChecker finds the lookup address.
                FeatureConfiguration.Register(registry);

                Assert.True(InsightsStateChecker.Instance.InsightsEnabled("bc-1", "token-1"));
                Assert.False(InsightsStateChecker.Instance.InsightsEnabled("bc-2", "token-1"));

                var insights = server.Requests.First(r => r.Path.StartsWith("/insights/"));
                // The token is expected in a Bearer Authorization header.
                Assert.Equal("Bearer token-1", insights.Headers["Authorization"]);
            }
        }

        [Fact]
        public void AProjectsSettingComesBeforeTheGeneralOneAndTheUserBeforeTheMachine()
        {
            var project = Guid.NewGuid();
            var registry = new Registry();
            registry.Values[@"HKEY_LOCAL_MACHINE\" + Features + @"Import\" + project + @"\|Folder"] = "machine-project";
            registry.Values[@"HKEY_CURRENT_USER\" + Features + @"Import\|Folder"] = "user";
            registry.Values[@"HKEY_LOCAL_MACHINE\" + Features + @"Import\" + Guid.Empty + @"\|Folder"] = "machine-empty";

            // The machine's project value is expected to win over the user's general one.
            Assert.Equal("machine-project", registry.RetrieveSetting(project, "Import", "Folder", "default"));
            // Guid.Empty is read as a project key of its own, giving machine-empty rather than the
            // user's general value.
            Assert.Equal("machine-empty", registry.RetrieveSetting(Guid.Empty, "Import", "Folder", "default"));
            Assert.Equal("default", registry.RetrieveSetting(project, "Export", "Folder", "default"));

            registry.Values[@"HKEY_CURRENT_USER\" + Features + @"Import\" + project + @"\|Folder"] = "user-project";
            // Adding a user value for the project afterwards is expected to leave the answer at
            // machine-project.
            Assert.Equal("machine-project", registry.RetrieveSetting(project, "Import", "Folder", "default"));
        }

        [Fact]
        public void AFeatureIsOnOnlyWhereItsValueIsOneAndOffWhereZero()
        {
            var project = Guid.NewGuid();
            var registry = new Registry();
            registry.Values[@"HKEY_CURRENT_USER\" + Features + @"Insights\" + project + "|"] = "0";
            registry.Values[@"HKEY_LOCAL_MACHINE\" + Features + @"Insights\" + "|"] = "1";
            registry.Values[@"HKEY_CURRENT_USER\" + Features + @"Audit\" + "|"] = "yes";

            // Off for this project: its user value is "0" even though the default is true.
            Assert.False(registry.GetFeatureState(project, "Insights", true));
            // A project with no value of its own falls back to the machine's general "1".
            Assert.True(registry.GetFeatureState(Guid.NewGuid(), "Insights", false));
            // "yes" is neither 1 nor 0, so the default decides: true here, false in the next line.
            Assert.True(registry.GetFeatureState(project, "Audit", true));
            Assert.False(registry.GetFeatureState(Guid.NewGuid(), "Audit", false));

            // the first answer stays for the project
            registry.Values[@"HKEY_CURRENT_USER\" + Features + @"Insights\" + project + "|"] = "1";
            Assert.False(registry.GetFeatureState(project, "Insights", true));
        }

        [Fact]
        public void NativeCodeGetsTheLocalizedTextOfAnIdInTheUsersLanguage()
        {
            // The culture is saved and restored in finally, and UserLanguage.UICulture is reset to
            // null, so later tests see the original language.
            var saved = System.Threading.Thread.CurrentThread.CurrentCulture;
            try
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");

                // With the thread culture en-US, asking for en-GB is expected to give en-US.
                Assert.Equal("en-US", UserLanguage.SetLanguage("en-GB").Name);
                Assert.Equal("Selected members", CppCompatibility.GetByIdProjectWiseDeliverablesManagementClientNativeLang("TXT_USERLIST_MEMBERS_DLG_TITLE"));

                Assert.Equal("de-DE", UserLanguage.SetLanguage("de-DE").Name);
                Assert.Equal("Selected members", CppCompatibility.GetByIdProjectWiseDeliverablesManagementClientNativeLang("TXT_USERLIST_MEMBERS_DLG_TITLE"));
                // An unknown id is expected to give null, not an empty string.
                Assert.Null(CppCompatibility.GetByIdProjectWiseDeliverablesManagementClientNativeLang("TXT_NO_SUCH_TEXT"));
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = saved;
                UserLanguage.UICulture = null;
            }
        }
    }
}
