/*
 * Supplies deploy and undeploy scripts as conditional script groups, plus verification scripts for
 * deployed and base tables. Each set is produced for the given scoped connection, and the
 * verification sets also take a parameter name.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using System.Collections.Generic;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    public interface IDeployScriptSource
    {
        IList<ConditionalDeployScripts> GetDeployScripts(IScopedConnection connection);

        IList<ConditionalDeployScripts> GetUndeployScripts(IScopedConnection connection);

        IList<string> GetDeployedTableVerificationScripts(IScopedConnection connection,
            string parameterName);

        IList<string> GetBaseTableVerificationScripts(IScopedConnection connection,
            string parameterName);
    }
}
