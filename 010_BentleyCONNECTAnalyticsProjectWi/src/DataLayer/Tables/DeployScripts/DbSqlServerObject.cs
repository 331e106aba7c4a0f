using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Definition of a SQL Server database object (e.g. a table, stored procedure, sequence etc)
    /// </summary>
    internal class DbSqlServerObject : DbObject
    {
        private DbSqlServerObject(DbObjectType objectType, string name, string[] createScripts, DbObjectDeployFlags deployFlags = DbObjectDeployFlags.Regular) : 
            base (SchemaWisdomFactory.GetWisdom (DatabaseType.SqlServer), objectType, name, createScripts, deployFlags)
        {}

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject Define(string name, params string[] createScripts)
        {
            return new DbSqlServerObject (DbObjectType.Table, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance; Object will stay around, even after undeploy operation.
        /// </summary>
        public static DbObject DefinePermanent (string name, params string[] createScripts)
        {
            return new DbSqlServerObject (DbObjectType.Table, name, createScripts, DbObjectDeployFlags.StaysAfterUndeploy);
        }

        /// <summary>
        /// Factory method to create an object instance; Its from-scratch script that doesn't precede anything, and should
        /// thus be kicked off after undeploy.
        /// </summary>
        public static DbObject DefineUndeployCleanupCmd(string name, params string[] createScripts)
        {
            return new DbSqlServerObject(DbObjectType.TableCleanupOnUndeployCmd, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefinePrcedure(string name, params string[] createScripts)
        {
            return new DbSqlServerObject(DbObjectType.Procedure, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefineTrigger(string name, params string[] createScripts)
        {
            return new DbSqlServerObject(DbObjectType.Trigger, name, createScripts, DbObjectDeployFlags.Regular);
        }
    }
}
