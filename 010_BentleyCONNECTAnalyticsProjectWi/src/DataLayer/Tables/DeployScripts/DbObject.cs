using System;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Definition of an Oracle or SQL Server database object (e.g. a table, stored procedure, sequence etc)
    /// </summary>
    internal abstract class DbObject
    {
        protected DbObject (ISchemaWisdom schemaWisdom, DbObjectType objectType, string name, string[] createScripts, DbObjectDeployFlags deployFlags)
        {
            SchemaWisdom = schemaWisdom;
            Name = name;
            ObjectType = objectType;
            CreateScripts = createScripts;

            DeployFlags = deployFlags;
        }

        /// <summary>
        /// System dependent helper class that helps us come up with db specific code to create various db objects (tables / procs / views)
        /// </summary>
        protected ISchemaWisdom SchemaWisdom { get; private set; }

        /// <summary>
        /// Name of the object, e.g. pw_td_foo, pw_strm_t_bar, etc. Must be unique within a given schem.
        /// </summary>
        protected string Name { get; private set; }

        /// <summary>
        /// Type of the database object (e.g. table / stored proc / sequence etc).
        /// </summary>
        public DbObjectType ObjectType { get; private set; }

        /// <summary>
        /// List of SQL (or PL/SQL) statements that create the object
        /// </summary>
        protected string[] CreateScripts { get; private set; }

        /// <summary>
        /// How this object should be handled during deploy / undeploy procedure.
        /// </summary>
        public DbObjectDeployFlags DeployFlags { get; set; }

        /// <summary>
        /// Try to create the SQL that creates this object; if the object already exists, no sql is generated.
        /// </summary>
        /// <returns>List of create scripts.</returns>
        public ConditionalDeployScripts GetConditionalCreateScripts ()
        {
            if (ObjectType == DbObjectType.TableFillOnDeployCmd)
            {
                string tabExistsParam = SchemaWisdom.DecorateParam("tabExists");
                return new ConditionalDeployScripts(
                    SchemaWisdom.GetObjectVerificationScript (DbObjectType.Table, Name, tabExistsParam, CheckType.Exists),
                    tabExistsParam,
                    SchemaWisdom.FinalProcessStatements (CreateScripts));
            }

            if (ObjectType == DbObjectType.TableCleanupOnUndeployCmd)
            {
                return null;
            }

            string missingObjectParam = SchemaWisdom.DecorateParam("isMissing");
            ConditionalDeployScripts retval = new ConditionalDeployScripts (
                SchemaWisdom.GetObjectVerificationScript(ObjectType, Name, missingObjectParam, CheckType.NotExists),
                missingObjectParam,
                SchemaWisdom.FinalProcessStatements (CreateScripts));

            return retval;
        }

        /// <summary>
        /// Try to create the SQL that drops this object; if the object doesn't  exists, no sql is generated.
        /// </summary>
        /// <returns>List of drop (and grant, if necessary) scripts.</returns>
        public ConditionalDeployScripts GetConditionalDropScripts ()
        {
            if (ObjectType == DbObjectType.TableFillOnDeployCmd)
            {
                return null;
            }

            if (ObjectType == DbObjectType.TableCleanupOnUndeployCmd)
            {
                string tabExistsParam = SchemaWisdom.DecorateParam("tabExists");
                return new ConditionalDeployScripts(
                    SchemaWisdom.GetObjectVerificationScript(DbObjectType.Table, Name, tabExistsParam, CheckType.Exists),
                    tabExistsParam,
                    SchemaWisdom.FinalProcessStatements(CreateScripts));
            }

            string dropScript = SchemaWisdom.GetObjectDropIfExistsStatement (ObjectType, Name);
            ConditionalDeployScripts retval = new ConditionalDeployScripts (null, null, new string[] {dropScript});

            return retval;
        }

        /// <summary>
        /// Produces a query that (when executed) will return 1 when the table exists; zero otherwise. Intendet for sanity checking
        /// objects from the outside.
        /// </summary>
        /// <param name="parameterName">Name of the parameter to use for this query</param>
        /// <param name="checkType">Is the script an "exists" or "doesn't exist" check.</param>
        /// <returns>System specific, SQL query script</returns>
        public string GetCheckExistsScript (string parameterName, CheckType checkType = CheckType.Exists)
        {
            if (ObjectType == DbObjectType.TableFillOnDeployCmd || ObjectType == DbObjectType.TableCleanupOnUndeployCmd)
            {
                return null;
            }

            return SchemaWisdom.GetObjectVerificationScript (ObjectType, Name, parameterName, checkType);
        }
    }
}
