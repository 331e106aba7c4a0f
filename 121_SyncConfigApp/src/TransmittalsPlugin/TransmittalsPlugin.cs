/*
 * Reads, from a SQL Server or Oracle database, which users can reach each mapped project and hands
 * them to an upload sink in batches. TransmittalsPlugin reads XML configuration and builds a
 * ConnectedSource, which keeps the connection string and data source name. Each PopOutgoingItems
 * call first passes a 30‑minute throttle shared by all instances for the same data source. It then
 * asks UploadUsers to list mapped projects and run the access query per project through
 * CollectUsers. Projects already uploaded in an unfinished pass are remembered per instance, so
 * the next call continues with the rest.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace TransmittalsPlugin
{
    /// <summary>
    /// Keeps the Oracle client types in one place so the rest of the code works only with the
    /// provider-neutral DbConnection and DbCommand.
    /// </summary>
    class OracleConnectionFactory
    {
        public static DbConnection MakeConnection(string connectionString)
        {
            return new Oracle.ManagedDataAccess.Client.OracleConnection(connectionString);
        }
        /// <summary>
        /// The cast only succeeds for commands made from an Oracle connection, so callers must
        /// check the database type first. Oracle binds parameters by position unless BindByName is
        /// set. The queries name parameters and repeat them, so binding must go by name.
        /// </summary>
        public static void FixParameterBinding(DbCommand cmd)
        {
            ((Oracle.ManagedDataAccess.Client.OracleCommand)cmd).BindByName = true;
        }
    }

    /// <summary>
    /// One row of the access query: the user number, name, email and a role string derived from the
    /// query's isadmin column.
    /// </summary>
    public class User
    {
		public User(int id, string name, string email, string role)
        {
            Role = role;
            Id = id;
            Name = name;
			Email = email;
        }

        public int Id { get; private set; }
        public string Name { get; private set; }
        public string Email { get; private set; }
        public string Role { get; private set; }
    }

    /// <summary>
    /// One upload item: the users found for a single source project, paired with the project GUID
    /// it maps to.
    /// </summary>
    public class ProjectWiseProjectUsers : IUploadItem
    {
        public ProjectWiseProjectUsers(Guid pwProject, Guid connectProject, IEnumerable<User> users)
        {
            ProjectWiseProject = pwProject;
            ConnectProject = connectProject;
            Users = users;
        }

        public Guid ProjectWiseProject { get; private set; }
        public Guid ConnectProject { get; private set; }
        public IEnumerable<User> Users { get; private set; }

        /// <summary>
        /// Counts the users by enumerating Users, and returns 0 when no sequence was given rather
        /// than throwing.
        /// </summary>
        public int GetCount()
        {
            if (Users == null)
            {
                return 0;
            }
            return Users.Count();
        }
    }

    /// <summary>
    /// Wraps a batch of upload items for the sink, always tagged with container version "1.0".
    /// </summary>
    public class UsersUploadContainer : IUploadContainer
    {
        public UsersUploadContainer(IList<IUploadItem> users)
        {
            ContainerVersion = "1.0";
            Users = users;
        }

        public string ContainerVersion { get; private set; }
        public IList<IUploadItem> Users { get; private set; }
    }


    public class TransmittalsPlugin : IUploadPlugin
    {
        /// <summary>
        /// Reads the text of the first child element with the given name. A missing element yields
        /// an empty string, so absent settings flow on as "" instead of null.
        /// </summary>
        private static string GetPluginConfigText(XmlNode node, string name)
        {
            var xnode = node.SelectSingleNode(name) as XmlElement;
            return xnode == null ? "" : xnode.InnerText;
        }

        /// <summary>
        /// Builds the connection string from the configuration, then passes the remaining settings
        /// to ConnectedSource.
        /// </summary>
        public IConnectedSource GetConnectedSource(XmlNode configuration)
        {
            if (configuration == null)
            {
                throw new ArgumentNullException("configuration");
            }

            // We're doing some casting here of the input xmlnode type to discrete parameters and values.
            // Clients of this plugin should keep in mind that plugin implementors could separate input parameters
            // like host, port, user, password, database into discrete variables in the XML configuration file

            var dbtype = GetPluginConfigText(configuration, "dbtype");
            // Enum.TryParse is case-sensitive and also accepts numeric text, so "Oracle" or "2"
            // gives Oracle, while "oracle", "" or an unknown name gives None.
            DatabaseType dbType = Enum.TryParse(dbtype, out dbType) ? dbType : DatabaseType.None;

            var server = GetPluginConfigText(configuration, "server");
            var user = GetPluginConfigText(configuration, "user");
            var password = GetPluginConfigText(configuration, "password");
            var catalog = GetPluginConfigText(configuration, "catalog");

            var bcuser = GetPluginConfigText(configuration, "bcuser");
            var bcpassword = GetPluginConfigText(configuration, "bcpassword");
            var configServiceEndPoint = GetPluginConfigText(configuration, "configserviceendpoint");

            var datasource = GetPluginConfigText(configuration, "datasource");
            var dsUser = GetPluginConfigText(configuration, "datasourceuser");
            var dsPassword = GetPluginConfigText(configuration, "datasourcepassword");

            // Only Oracle gets the form without Initial Catalog. Every other type, None included,
            // gets the SQL Server style string with the catalog.
            var connstr = dbType == DatabaseType.Oracle
                              ? $"Data Source={server};User ID={user};Password={password};"
                              : $@"Data Source={server};Initial Catalog={catalog};User ID={user};Password={password};";

            return new ConnectedSource(dbType, connstr, bcuser, bcpassword, configServiceEndPoint, datasource, dsUser, dsPassword);
        }

        /// <summary>
        /// The only task name offered, and the only one RunScheduledTask accepts.
        /// </summary>
        public IList<string> GetScheduledTaskNames()
        {
            return new[] {"collection"}.ToList();
        }

        internal enum DatabaseType
        {
            None = 0,
            SqlServer = 1,
            Oracle = 2,
        };
    }


    internal class ConnectedSource : IConnectedSource
    {
		/// <summary>
		/// Bit masks for access rights. The queries compare a stored mask to FULL (0xffff) or NONE
		/// (0) for exact equality, not bit by bit, so any other mask counts as an ordinary allow.
		/// </summary>
		[Flags]
        private enum Access
        {
            NONE         = 0,
            CNTRL        = 0x01,
            WRITE        = 0x02,
            READ         = 0x04,
            FWRITE       = 0x08,
            FREAD        = 0x10,
            CREATE       = 0x20,
            DELETE       = 0x40,
            FREE         = 0x80,
            CWST         = 0x100,
            OWNER        = 0x200,
            FULL         = 0xffff
        }

		/// <summary>
		/// Member kinds used in ACL and list rows. Their integer values are passed to the queries
		/// as parameters.
		/// </summary>
		private enum MemberType
		{
            User     = 1,
            Group    = 2,
            List     = 3,
            Everyone = 4
        }

		/// <summary>
		/// Only Administrator and Custom are produced by CollectUsers, as the role string of each
		/// User.
		/// </summary>
		private enum Role
        {
            Administrator = 0,
            Leader        = 1,
            TeamMember    = 2,
            Observer      = 3,
            Custom        = 5
        }

		private const Access LeaderRole = Access.WRITE | Access.READ | Access.CREATE | Access.DELETE;
        private const Access MemberRole = Access.WRITE | Access.READ | Access.CREATE;
        private const Access ObserverRole = Access.READ;

        private readonly string m_connectionString;
		private readonly string m_datasource;
		private readonly HashSet<Guid> m_processedProjects = new HashSet<Guid>();
        private readonly TransmittalsPlugin.DatabaseType m_dbType;
        /// <summary>
        /// Static, so every instance shares it: the last upload start time per data source name,
        /// used for the 30‑minute throttle.
        /// </summary>
        private static Dictionary<string, DateTime> m_updatetimes = new Dictionary<string, DateTime>();

        /// <summary>
        /// Only the database type, connection string and data source name are kept. The other
        /// credential arguments are not stored.
        /// </summary>
        public ConnectedSource(TransmittalsPlugin.DatabaseType dbType, string connectionString, string bcuser, string bcpassword, string configServiceEndPoint, string datasource, string dsUser, string dsPassword)
        {
            m_dbType = dbType;
            m_connectionString = connectionString;
            m_datasource = datasource;

            BentleyProductId = 1016;
            BentleySiteId = 30000000008982;
        }

        public int BentleyProductId { get; private set; }
        public long BentleySiteId { get; private set; }

        public void Dispose()
        {
        }

        /// <summary>
        /// Pushes at most one batch of per-project user lists and reports through eos whether the
        /// pass over all projects has finished.
        /// </summary>
        public void PopOutgoingItems(uint maxCount, IPayloadSink sink, out bool eos)
        {
            if (sink == null)
            {
                throw new ArgumentNullException("sink");
            }

            if (maxCount < 1)
            {
                throw new ArgumentException("maxCount must be greater than zero");
            }

            DateTime now, lastupdated;

            // The lock guards the shared dictionary across instances. The new time is stored
            // before any query runs, so a call that later throws still starts a 30‑minute wait. A
            // call within 30 minutes of the last start returns eos = true and pushes nothing.
            lock (m_updatetimes)
            {
                now = DateTime.UtcNow;
                if (m_updatetimes.TryGetValue(m_datasource, out lastupdated))
                {
                    if (lastupdated + TimeSpan.FromMinutes(30) > now)
                    {
                        eos = true;
                        return;
                    }
                    m_updatetimes[m_datasource] = now;
                }
                else
                {
                    m_updatetimes.Add(m_datasource, now);
                }
            }

            var usersPerProject = new List<IUploadItem>();

            // UploadUsers may overshoot maxCount, because it only stops after the project that
            // crossed the limit. For example, with maxCount 100 and projects of 60 and 50 users,
            // both projects are added and 110 users are pushed.
            eos = UploadUsers(maxCount, usersPerProject);
            sink.PushItems(usersPerProject, (c) => new UsersUploadContainer(c));

            // On an unfinished pass, every project just pushed is remembered, so the next call's
            // UploadUsers skips it. The set is per instance, unlike the static throttle times.
            if (eos) // processed all users -> clear cached processed projects and start again on next invocation
            {
                m_processedProjects.Clear();
            }
            else
            {
                foreach (var item in usersPerProject)
                {
                    m_processedProjects.Add(((ProjectWiseProjectUsers)item).ProjectWiseProject);
                }
            }
        }

        /// <summary>
        /// Checks the task name and reports the task as complete at once, without doing any work.
        /// </summary>
        public void RunScheduledTask(string taskName, IProjectServiceStatusProvider statusProvider, out bool taskIsComplete)
        {
            if (taskName == null)
            {
                throw new ArgumentNullException("taskName");
            }

            if (taskName != "collection")
            {
                throw new ArgumentException("This plugin only supports 'collection' task.");
            }

            taskIsComplete = true;
        }

        /// <summary>
        /// Runs the access query for one source project on a fresh connection, appends one
        /// ProjectWiseProjectUsers item (possibly with no users), and returns how many users it
        /// added.
        /// </summary>
        private int CollectUsers(IList<IUploadItem> usersPerProject, Guid pwProject, Guid bcProject)
        {
            // Only SqlServer opens a SqlConnection. Every other type, None included, opens an
            // Oracle connection.
            using (var conn = m_dbType == TransmittalsPlugin.DatabaseType.SqlServer ? (DbConnection)new SqlConnection(m_connectionString) : OracleConnectionFactory.MakeConnection(m_connectionString))
            {
                conn.Open();

                using (var sqlCommand = conn.CreateCommand())
                {

                    string sql;
                    string paramPrefix;
                    if (m_dbType == TransmittalsPlugin.DatabaseType.Oracle)
                    {
                        sql = GetOracleSql();
                        paramPrefix = ":";
                    }
                    else
                    {
                        sql = GetMsSql();
                        paramPrefix = "@";
                    }

                    // Builds a named parameter with the dialect's prefix, for example
                    // ":projectGuid" on Oracle or "@projectGuid" on SQL Server. Ints are typed
                    // Int32 and everything else String. It also sets CommandText to the chosen
                    // query on each call.
                    Func<string, object, DbParameter> addParam = (name, val) =>
                                                 {
                                                     sqlCommand.CommandText = sql;
                                                     DbParameter p = sqlCommand.CreateParameter();
                                                     p.ParameterName = $"{paramPrefix}{name}";
                                                     p.DbType = val is int ? DbType.Int32 : DbType.String;
                                                     p.Value = val;
                                                     sqlCommand.Parameters.Add(p);
                                                     return p;
                                                 };

                    // Format "D" gives 36 characters with hyphens and no braces, lower-cased here
                    // so it matches the stored project GUID text.
                    addParam("projectGuid", pwProject.ToString("D").ToLowerInvariant());
                    addParam("memberTypeUser", (int)MemberType.User);
                    addParam("memberTypeGroup", (int)MemberType.Group);
                    addParam("memberTypeList", (int)MemberType.List);
                    addParam("memberTypeEveryone", (int)MemberType.Everyone);
                    addParam("accessRightFull", (int)Access.FULL);
                    addParam("accessRightNone", (int)Access.NONE);

                    if (m_dbType == TransmittalsPlugin.DatabaseType.Oracle)
                    {
                        // Must happen before ExecuteReader, because the Oracle query references
                        // each named parameter, some of them several times.
                        OracleConnectionFactory.FixParameterBinding(sqlCommand);
                    }

                    using (var reader = sqlCommand.ExecuteReader())
                    {
                        int i = 0;

                        List<User> users = new List<User>();

                        while (reader.Read())
                        {
                            // The columns are cast straight to int and string, so a NULL or a
                            // differently typed column value throws. An isadmin of 1 maps to
                            // "Administrator", and anything else to "Custom".
                            users.Add(new User((int)reader["userno"], (string)reader["username"], (string)reader["email"], (int)reader["isadmin"] == 1 ? Role.Administrator.ToString() : Role.Custom.ToString()));
                            ++i;
                        }

                        usersPerProject.Add(new ProjectWiseProjectUsers(pwProject, bcProject, users));
                        return i;
                    }
                }
            }
        }

	    private static string GetMsSql()
	    {
		    // Works out each user's effective access to one project. It collects ACL entries at
		    // four levels: 1 direct user, 2 group, 3 user list, 4 everyone. For each user it finds
		    // the lowest level with FULL, with another non-NONE mask, and with NONE, using 1000
		    // when there is none. Users are kept when the admin or allow level is lower than the
		    // deny level. For example, FULL through a group (2) and NONE directly (1) gives
		    // minAdmin 2, minDeny 1, so the user is dropped. A tie is not strictly lower, so deny
		    // wins.
		    var sqlbase = @"with
                    AllUsers (userno, username, email) as
                        (
                        select o_userno, o_username, o_email from dms_user
                        ),
                    ProjectAcl (aclno) as
                        (
                        select o_aclno from dms_proj where o_projguid = @projectGuid
                        ),
                    GroupMembers (userno, groupno) as
                        (
                        select o_userno, o_groupno 
                            from dms_grpm
                        ),
                    ListMembers (userno, listno) as
                        (
                        select o_memberno, o_usrlstno 
                            from dms_ulsm
                            where o_memtype = @memberTypeUser
                        union all 
                        select gm.userno, l.o_usrlstno 
                            from dms_ulsm l
                            join GroupMembers gm on gm.groupno = l.o_memberno
                            where l.o_memtype = @memberTypeGroup
                        union all
                        select lm.userno, l.o_usrlstno 
                            from dms_ulsm l
                            join ListMembers lm on lm.listno = l.o_memberno
                            where l.o_memtype = @memberTypeList
                        ),
                    AclEntries (o_memberno, o_memtype, o_mask) as
                        (
                        select ac.o_memberno, ac.o_memtype, ac.o_mask
                            from  dms_acce ac 
                            join ProjectAcl pa on pa.aclno = ac.o_aclno
                            where ac.o_workflowno = 0 and ac.o_stateno = 0 and ac.o_objtype = 2
                        ),
                    UserAccess (userno, access) as 
                        (
                        select ac.o_memberno, ac.o_mask
                            from  AclEntries ac 
                            where ac.o_memtype = @memberTypeUser
                        ),
                    GroupAccess (userno, access) as 
                        (
                        select gm.userno, ac.o_mask
                            from  AclEntries ac 
                            join GroupMembers gm on gm.groupno = ac.o_memberno
                            where ac.o_memtype = @memberTypeGroup
                        ),
                    ListAccess (userno, access) as 
                        (
                        select lm.userno, ac.o_mask
                            from  AclEntries ac 
                            join ListMembers lm on lm.listno = ac.o_memberno
                            where ac.o_memtype = @memberTypeList
                        ),
                    ElseAccess (userno, access) as 
                        (
                        select userno, ac.o_mask
                            from AclEntries ac, AllUsers
                            where ac.o_memtype = @memberTypeEveryone
                        ),
                    AllAccess (userno, level, access) as
                        (
                        select userno, 1 level, access from UserAccess
                        union all
                        select userno, 2 level, access from GroupAccess
                        union all
                        select userno, 3 level, access from ListAccess
                        union all
                        select userno, 4 level, access from ElseAccess
                        )
                    ,GrantLevels (userno, minAdmin, minAllow, minDeny) as
                        (
                        select aa.userno,
                                min(case when aa.access = @accessRightFull then aa.level else 1000 end), 
                                min(case when aa.access <> @accessRightFull and aa.access <> @accessRightNone then aa.level else 1000 end),
                                min(case when aa.access = @accessRightNone then aa.level else 1000 end)
                            from AllAccess aa
                            group by aa.userno
                        )
                    ,AdminUsers (userno, isadmin) as
                        (
                        select gl.userno, 1
                            from GrantLevels gl
                            where gl.minAdmin < gl.minDeny
                        )
                    ,AllowedUsers (userno, isadmin) as
                        (
                        select gl.userno, 0
                            from GrantLevels gl
                            where minAllow < minDeny and minAdmin >= minDeny
                        )
                    ,Result (userno, isadmin) as
                        (
                        select userno, isadmin from AdminUsers
                        union
                        select userno, isadmin from AllowedUsers
                        )
                    select au.userno, au.username, au.email, r.isadmin from Result r
                           join AllUsers au on r.userno = au.userno;";

		    return sqlbase;
		}

		/// <summary>
		/// Oracle form of the same access query. Nested lists are flattened with CONNECT BY from
		/// each list root instead of a recursive CTE. Each list in dms_ulst is also mapped to
		/// itself, so its direct members count too. Column names such as ulevel and uaccess differ,
		/// but the four levels, the 1000 defaults and the admin and allow rules are the same. A
		/// user never qualifies as both admin and allowed, because one needs minAdmin &lt; minDeny
		/// and the other minAdmin &gt;= minDeny.
		/// </summary>
		private static string GetOracleSql()
		{
			var sqlbase = @"with 
                  AllUsers as
                        (
                        select o_userno as userno, o_username as username, o_email as email from dms_user
                        ),
                    ProjectAcl as
                        (
                        select o_aclno as aclno from dms_proj where o_projguid = :projectGuid
                        ),
                    GroupMembers as
                        (
                        select o_userno as userno, o_groupno as groupno
                            from dms_grpm
                        ),
                    ListsInsideLists as
                      (
                      select distinct CONNECT_BY_ROOT  o_usrlstno lst, o_memberno mem from dms_ulsm
                                  start with o_memtype = :memberTypeList
                                  connect by prior o_memberno = o_usrlstno and o_memtype = :memberTypeList
                                  union all 
                                  select o_usrlstno, o_usrlstno from dms_ulst                      
                      ),
                    ListMembers as
                        (
                        select M.o_memberno as userno, L.lst as listno
                            from ListsInsideLists L inner join dms_ulsm M  on l.mem = m.o_usrlstno and m.o_memtype = :memberTypeUser
                        union all 
                        select gm.userno, l.lst as listno
                            from ListsInsideLists L inner join dms_ulsm M  on l.mem = m.o_usrlstno and m.o_memtype = :memberTypeGroup
                                                    inner join GroupMembers gm on gm.groupno = m.o_memberno
                        ),
                    AclEntries as
                        (
                        select ac.o_memberno, ac.o_memtype, ac.o_mask
                            from  dms_acce ac 
                            join ProjectAcl pa on pa.aclno = ac.o_aclno
                            where ac.o_workflowno = 0 and ac.o_stateno = 0 and ac.o_objtype = 2
                        ),
                    UserAccess as 
                        (
                        select ac.o_memberno as userno, ac.o_mask as uaccess
                            from  AclEntries ac 
                            where ac.o_memtype = :memberTypeUser
                        ),
                    GroupAccess as 
                        (
                        select gm.userno, ac.o_mask as uaccess
                            from  AclEntries ac 
                            join GroupMembers gm on gm.groupno = ac.o_memberno
                            where ac.o_memtype = :memberTypeGroup
                        ),
                    ListAccess as 
                        (
                        select lm.userno, ac.o_mask as uaccess
                            from  AclEntries ac 
                            join ListMembers lm on lm.listno = ac.o_memberno
                            where ac.o_memtype = :memberTypeList
                        ),
                    ElseAccess as 
                        (
                        select userno, ac.o_mask as uaccess
                            from AclEntries ac, AllUsers
                            where ac.o_memtype = :memberTypeEveryone
                        ),
                    AllAccess as
                        (
                        select userno, 1 ulevel, uaccess from UserAccess
                        union all
                        select userno, 2 ulevel, uaccess from GroupAccess
                        union all
                        select userno, 3 ulevel, uaccess from ListAccess
                        union all
                        select userno, 4 ulevel, uaccess from ElseAccess
                        )
                    ,GrantLevels as
                        (
                        select aa.userno,
                                min(case when aa.uaccess = :accessRightFull then aa.ulevel else 1000 end) as minAdmin, 
                                min(case when aa.uaccess <> :accessRightFull and aa.uaccess <> :accessRightNone then aa.ulevel else 1000 end) as minAllow,
                                min(case when aa.uaccess = :accessRightNone then aa.ulevel else 1000 end) as minDeny
                            from AllAccess aa
                            group by aa.userno
                        )
                    ,AdminUsers as
                        (
                        select gl.userno, 1 isadmin
                            from GrantLevels gl
                            where gl.minAdmin < gl.minDeny
                        )
                    ,AllowedUsers as
                        (
                        select gl.userno, 0 isadmin
                            from GrantLevels gl
                            where minAllow < minDeny and minAdmin >= minDeny
                        )
                    ,Result as
                        (
                        select userno, isadmin from AdminUsers
                        union
                        select userno, isadmin from AllowedUsers
                        )
                    select au.userno, au.username, au.email, r.isadmin from Result r
                           join AllUsers au on r.userno = au.userno";

			return sqlbase;
		}

        /// <summary>
        /// Returns true when every unprocessed mapped project has been collected, or false as soon
        /// as the running user count reaches maxCount. Items are appended to usersPerProject either
        /// way.
        /// </summary>
        private bool UploadUsers(uint maxCount, IList<IUploadItem> usersPerProject)
        {
            // projects
            var project_map = new List<Tuple<Guid, Guid>>(); // guid:pw -> guid:bc

            using (var conn = m_dbType == TransmittalsPlugin.DatabaseType.SqlServer ? (DbConnection)new SqlConnection(m_connectionString) : OracleConnectionFactory.MakeConnection(m_connectionString))
            {
                conn.Open();

                using (var sqlCommand = conn.CreateCommand())
                {
                    // Reads the project mapping as pairs of a source project GUID and a target
                    // GUID stored as a string property. Both are parsed with Guid.Parse, which
                    // throws on malformed text.
                    sqlCommand.CommandText = @"select o_projguid, o_stringval from dms_projprop p
                                               where p.o_classguid = 'dD2c0aef-4df8-4a4a-a576-8cca385ad3e0' and p.o_propid = 4";

                    using (var reader = sqlCommand.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var pw_proj = Guid.Parse((string)reader["o_projguid"]);
                            // Projects already pushed in the current pass are skipped. The whole
                            // mapping is read, and this connection closed, before any per-project
                            // query opens its own connection.
                            if (m_processedProjects.Contains(pw_proj) == false)
                            {
                                var bc_project = Guid.Parse((string)reader["o_stringval"]);
                                project_map.Add(Tuple.Create(pw_proj, bc_project));
                            }
                        }
                    }
                }
            }

            // collect users
            int collectedCount = 0;
            foreach (var pwbc in project_map)
            {
                var projectGuid = pwbc.Item1;
                var monikerGuid = pwbc.Item2;
                collectedCount += CollectUsers(usersPerProject, projectGuid, monikerGuid);
                // The check runs after each project, so a single project with more users than
                // maxCount is still uploaded whole, and the method then returns false.
                if (collectedCount >= maxCount)
                {
                    return false;
                }
            }

            return true;
        }

    }
}
