/*
 * Holds one process-wide CValues instance, created by the static constructor before Global is
 * first used. It supplies request paths, query filter text, the fixed fields of the billing
 * context project and two shared client objects. Callers read Global.Values, and disposing it
 * disposes both clients.
 */
using Bentley.Connect.Client.API.V1;
using Bentley.Discovery.Buddi.Client;
using System;

namespace ContextRegistryAPI
{
    class Global
    {
        public class CValues : IDisposable
        {
            public string CONTEXT_REGISTRY_PROJECT_URI = "/sv1.0/Repositories/BentleyCONNECT--Main/ConnectedContext/Project";
            /// <summary>
            /// The {0} is a placeholder for a context id, to be filled with string.Format before
            /// the path is used.
            /// </summary>
            public string CONTEXT_SETTINGS_PAY_FOR_EXTERNAL_USERS_URI = "/v1/ContextEntitlementSettings/Context/{0}/PayForExternalUsers";
            
            // ProjectType: 9999 - Billing Context
            // ProjectIndustry: 9999 - Billing Context

            public string CONTEXT_PROJECT_INDUSTRY_TYPE = "9999";
            public string CONTEXT_PROJECT_TYPE = "9999";
            public string CONTEXT_PROJECT_NAME = "Billing Context";
            public string CONTEXT_PROJECT_SOLUTION_TYPE = "PWDatasource";

            /// <summary>
            /// Query suffix that selects all properties; its {0} takes an UltimateRefId, and its
            /// literal values repeat the CONTEXT_PROJECT_* fields above, so changing one of them
            /// means changing the other.
            /// </summary>
            public string CONTEXT_REGISTRY_PROJECT_FILTER_PART = "?$select=*&" +
               	    "$filter=SolutionType+eq+'PWDatasource'+and+Name+eq+'Billing Context'" +
                    "+and+UltimateRefId+eq+'{0}'" +
            		"+and+AllowExternalTeamMembers+eq+true" +
            		"+and+Industry+eq+'9999'+and+Type+eq+'9999'";
    		        // NOTE: Type and Industry = '9999' - Billing Context

            public int CONTEXT_CREATION_ATTEMPT_COUNT = 3;

    		public BUDDIClient BuddiClient = new BUDDIClient();
            public ConnectClientAPI CCApi = new ConnectClientAPI();

            /// <summary>
            /// Releases the clients only when called from Dispose(); with false it does nothing.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (disposing)
                {
                    if (null != BuddiClient)
                    {
                        BuddiClient.Dispose();
                    }

                    if (null != CCApi)
                    {
                        CCApi.Dispose();
                    }
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }
        }

        public static CValues Values = null;

        static Global()
        {
            Values = new CValues();
        }
    }
}
