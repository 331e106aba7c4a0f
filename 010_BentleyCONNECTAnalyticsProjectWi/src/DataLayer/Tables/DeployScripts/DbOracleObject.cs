using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Definition of an Oracle DB database object (e.g. a table, stored procedure, sequence etc)
    /// </summary>
    internal class DbOracleObject : DbObject
    {
        private DbOracleObject(DbObjectType objectType, string name, string[] createScripts, DbObjectDeployFlags deployFlags = DbObjectDeployFlags.Regular) : 
            base (SchemaWisdomFactory.GetWisdom (DatabaseType.Oracle), objectType, name, createScripts, deployFlags)
        {}

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject Define(string name, params string[] createScripts)
        {
            return new DbOracleObject (DbObjectType.Table, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance; created object will remain permanently (even after undeploy operation)
        /// </summary>
        public static DbObject DefinePermanent(string name, params string[] createScripts)
        {
            return new DbOracleObject (DbObjectType.Table, name, createScripts, DbObjectDeployFlags.StaysAfterUndeploy);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefinePackace (string name, params string[] createScripts)
        {
            return new DbOracleObject(DbObjectType.Package, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefinePrcedure(string name, params string[] createScripts)
        {
            return new DbOracleObject(DbObjectType.Procedure, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefineTrigger(string name, params string[] createScripts)
        {
            return new DbOracleObject(DbObjectType.Trigger, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefineSequence(string name, params string[] createScripts)
        {
            return new DbOracleObject (DbObjectType.Sequence, name, createScripts, DbObjectDeployFlags.Regular);
        }

        /// <summary>
        /// Factory method to create an object instance; object will stay around (even after undeploy).
        /// </summary>
        public static DbObject DefinePermanentSequence (string name, params string[] createScripts)
        {
            return new DbOracleObject (DbObjectType.Sequence, name, createScripts, DbObjectDeployFlags.StaysAfterUndeploy);
        }

        /// <summary>
        /// Factory method to create an object instance;
        /// </summary>
        public static DbObject DefineType (string name, params string[] createScripts)
        {
            return new DbOracleObject (DbObjectType.Type, name, createScripts, DbObjectDeployFlags.Regular);
        }
        
        /// <summary>
        /// Factory method to create an object instance; Its from-scratch script that doesn't precede anything, and should
        /// thus be kicked off after undeploy.
        /// </summary>
        public static DbObject DefineUndeployCleanupCmd(string name, params string[] createScripts)
        {
            return new DbOracleObject(DbObjectType.TableCleanupOnUndeployCmd, name, createScripts, DbObjectDeployFlags.Regular);
        }
    }
}
