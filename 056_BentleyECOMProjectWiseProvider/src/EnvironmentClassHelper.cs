using Bentley.ECObjects.Schema;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// Helper class for mapping environment classes and environment instance identifiers
    /// </summary>
    public class EnvironmentClassHelper
        {
        /// <summary>
        /// Gets an environment class name from  a specified instance identifier according to the conventions used by the ECM AccessLayer component, which is basically a class full name with "." replaced by "_"
        /// </summary>
        /// <param name="instanceId">An environment instance identifier</param>
        public static string GetEnvironmentClassFromId(string instanceId)
            {
            string result = instanceId;
            ECNameValidation.EncodeToValidName(ref result);
            return result;
            }
        }
    }
