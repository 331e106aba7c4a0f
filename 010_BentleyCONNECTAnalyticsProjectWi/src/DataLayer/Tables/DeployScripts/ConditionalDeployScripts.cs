using System.Collections.Generic;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Conditional deploy scripts, that are executed only if the given check script returns data.
    /// </summary>
    /// <remarks>Does not verify any data retrieved is an integrity failure - that is integrity hook's job.</remarks>
    public class ConditionalDeployScripts
    {
        /// <summary>
        /// Constructor for minimal parameter set.
        /// </summary>
        /// <param name="deployScripts">List of scripts to deploy when check deploy needed condition is met.</param>
        public ConditionalDeployScripts(IList<string> deployScripts) : this(null, null, deployScripts)
        {
        }

        /// <summary>
        /// Maximum baggage constructor.
        /// </summary>
        /// <param name="checkDeployIsNeededScript">Script used to check a certain condition. If script returns data, deployment is executed.</param>
        /// <param name="checkDeployIsNeededParameter">Prepared statement parameter for script.</param>
        /// <param name="deployScripts">List of scripts to deploy when check deploy needed condition is met.</param>
        public ConditionalDeployScripts(string checkDeployIsNeededScript, string checkDeployIsNeededParameter, IList<string> deployScripts)
        {
            DeployScripts = deployScripts;
            CheckDeployIsNeededParameter = checkDeployIsNeededParameter;
            CheckDeployIsNeededScript = checkDeployIsNeededScript;
        }

        /// <summary>
        /// Script used to check a certain condition. If script returns data, deployment is executed.
        /// </summary>
        public string CheckDeployIsNeededScript { get; private set; }

        /// <summary>
        /// Prepared statement parameter for script.
        /// </summary>
        public string CheckDeployIsNeededParameter { get; private set; }

        /// <summary>
        /// List of scripts to deploy when check deploy needed condition is met.
        /// </summary>
        public IList<string> DeployScripts { get; private set; }
    }
}
