/*
 * Supplies the SQL Server definitions of the common rev_ tables as a DbObject array that the base
 * ScriptsForCommonRevTabs consumes, with the constructor only forwarding honorStaysAfterUndeploy
 * to that base. Each entry pairs a table name with one or more statements: the create table first,
 * then any indexes or seed rows for it. rev_repository_info is defined as permanent and gets an
 * undeploy cleanup command, while every other table goes through Define. The array lists each
 * table after every table its foreign keys point to, for example rev_object_types before
 * rev_distr_records and rev_event_assgnmt before rev_push_queue, so running the scripts in array
 * order lets each reference resolve.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    // MUST KEEP THIS ONE IN SYNC WITH ALL OTHER ScriptsForCommonRevTabs*.cs

    /// <summary>
    /// Class implementing RevTableDeployScriptSourceAbc to produce the table deploy scripts for MS SQL Server
    /// </summary>
    internal class ScriptsForCommonRevTabsSqlServer : ScriptsForCommonRevTabs
    {
        /// <summary>
        /// The ScriptsForCommonRevTabsSqlServer class constructor
        /// </summary>
        /// <param name="honorStaysAfterUndeploy">true if stays should be honored after stream undeploy, false otherwise</param>
        public ScriptsForCommonRevTabsSqlServer(bool honorStaysAfterUndeploy)
            : base(honorStaysAfterUndeploy)
        { }

        /// <summary>
        /// The property to access dbObjectList containing the scripts for the common plugin tables
        /// </summary>
        protected override DbObject[] DbObjectList
        {
            // Each read builds a fresh array of fresh DbObject instances, so a caller that changes
            // what it gets back does not affect later reads. Integer ids here are numeric(20,0)
            // identity columns starting at 1. rev_subscriber.o_revseqno is a SQL Server
            // rowversion, which the server sets again on every insert or update of that row. In
            // the other tables o_revseqno is a plain numeric that the writer has to supply.
            get
            {
                // The check constraints hold these rules. In rev_subscriber the Y/N flags form a
                // chain: active needs ready (ch4), ready needs enabled (ch5), and a start
                // timestamp needs active (ch6), so enabled='N' with ready='Y' is rejected. In
                // rev_event_assgnmt and rev_distr_queue, a nonzero o_sourcerecord needs the origin
                // or operation to be '+' or '-', and zero needs it to be neither: sourcerecord 5
                // with 'X' fails ch1, and 0 with '+' fails ch2. In rev_inventory_status the lastid
                // columns fill in order, so lastid3 needs lastid2 and lastid2 needs lastid1. The
                // repository cleanup deletes every row except the one with a fixed o_paramguid,
                // and rev_source_repos is seeded with one row.
                return new DbObject[]
                {
                    DbSqlServerObject.DefinePermanent("rev_repository_info",
                        @"
                            create table rev_repository_info (
                                [o_rowid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_paramguid] [uniqueidentifier] NOT NULL,
                                [o_paramvalue] [nvarchar](512) NOT null,
                                CONSTRAINT rev_repository_info_pk PRIMARY KEY ([o_rowid]),
                                CONSTRAINT rev_repository_info_uk UNIQUE (o_paramguid)
                                );"
                        ) ,
                    DbSqlServerObject.DefineUndeployCleanupCmd("rev_repository_info",
                        @"
                            delete from rev_repository_info where [o_paramguid] <> 'cf26779c-4587-4717-a8d6-365dfb27956f';"
                        ),
                    DbSqlServerObject.Define("rev_subscriber",
                        @"
                            create table rev_subscriber (
                                [o_subscrid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_rootobjguid] [uniqueidentifier] NOT NULL,
                                [o_subscrguid] [uniqueidentifier] NULL,
                                [o_name] [nvarchar](512) NOT null,
                                [o_isenabled] [char](1) NOT NULL,
                                [o_isready] [char](1) NOT NULL,
                                [o_isactive] [char](1) NOT NULL,
                                [o_ispublished] [char](1) NOT NULL,
                                [o_revseqno] rowversion,
                                [o_updatetimestamp] [datetime2] NOT NULL,
                                [o_starttimestamp] [datetime2] NULL,
                                [o_rechecktimestamp] [datetime2] NULL,
                                CONSTRAINT rev_subscriber_pk PRIMARY KEY ([o_subscrid]),
                                CONSTRAINT rev_subscriber_uk UNIQUE (o_subscrguid),
                                CONSTRAINT rev_subscriber_ch1 CHECK ([o_isenabled] = 'Y' or [o_isenabled] = 'N'),
                                CONSTRAINT rev_subscriber_ch2 CHECK ([o_isready] = 'Y' or [o_isready] = 'N'),
                                CONSTRAINT rev_subscriber_ch3 CHECK ([o_isactive] = 'Y' or [o_isactive] = 'N'),
                                CONSTRAINT rev_subscriber_ch4 CHECK ([o_isactive] = 'N' or [o_isready] = 'Y'),
                                CONSTRAINT rev_subscriber_ch5 CHECK ([o_isready] = 'N' or [o_isenabled] = 'Y'),
                                CONSTRAINT rev_subscriber_ch6 CHECK ([o_starttimestamp] is null or o_isactive = 'Y'),
                                CONSTRAINT rev_subscriber_ch7 CHECK ([o_ispublished] = 'Y' or [o_ispublished] = 'N')
                                );"
                        ),
                    DbSqlServerObject.Define("rev_object_types",
                        @"
                            create table rev_object_types (
                                [o_objtypeid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_objtypename] [varchar](1024) NOT NULL,
                                CONSTRAINT rev_object_types_pk PRIMARY KEY ([o_objtypeid]),
                                CONSTRAINT rev_object_types_uk UNIQUE ([o_objtypename])
                                );"
                        ),
                    DbSqlServerObject.Define("rev_distr_records",
                        @"
                            create table rev_distr_records (
                                [o_distrrecid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_revseqno] [numeric](20,0) NOT NULL,
                                [o_ordinalno] [numeric](20,0) NOT NULL,
                                [o_objtypeid] [numeric](20,0) NOT NULL,
                                [o_objguid] [uniqueidentifier] NOT NULL,
                                [o_body][nvarchar](max) NULL,
                                CONSTRAINT rev_distr_records_pk PRIMARY KEY ([o_distrrecid]),
                                CONSTRAINT rev_distr_records_uk UNIQUE ([o_objguid], [o_ordinalno]),
                                CONSTRAINT rev_distr_records_fk FOREIGN KEY ([o_objtypeid]) references [rev_object_types]([o_objtypeid])
                                );",
                        @"
                            create unique index i_rev_distr_records_1 on rev_distr_records (
                                [o_objguid] asc,
                                [o_distrrecid] asc
                                );"
                        ),
                    DbSqlServerObject.Define("rev_inventory_status",
                        @"
                            create table rev_inventory_status (
                                [o_objtypeid] [numeric](20,0) NOT NULL,
                                [o_iscomplete] [char](1) NOT NULL,
                                [o_lastid1] [char](36) NULL,
                                [o_lastid2] [char](36) NULL,
                                [o_lastid3] [char](36) NULL,
                                [o_maxunionrev] [numeric](20,0) NULL,
                                [o_maxunionordinal] [numeric](20,0) NULL,
                                [o_count_processed] [numeric](20,0) NOT NULL,
                                [o_count_expected] [numeric](20,0) NOT NULL,
                                CONSTRAINT rev_inventory_ch1 CHECK ([o_lastid1] is not null or ([o_lastid2] is null and [o_lastid3] is null)),
                                CONSTRAINT rev_inventory_ch2 CHECK ([o_lastid2] is not null or [o_lastid3] is null),
                                CONSTRAINT rev_inventory_pk PRIMARY KEY ([o_objtypeid]),
                                CONSTRAINT rev_inventory_fk FOREIGN KEY ([o_objtypeid]) references [rev_object_types]([o_objtypeid])
                                );"
                        ),
                    DbSqlServerObject.Define("rev_curr_hierarchy",
                        @"
                            create table rev_curr_hierarchy (
                                [o_objguid] [uniqueidentifier] NOT NULL,
                                [o_distrrecid] [numeric](20,0) NOT NULL,
                                [o_parentguid] [uniqueidentifier] NOT NULL,
                                [o_hierarchytype] [numeric](20,0) NOT NULL,
                                CONSTRAINT rev_curr_hierarchy_pk PRIMARY KEY ([o_objguid], [o_hierarchytype]),
                                CONSTRAINT rev_curr_hierarchy_uk UNIQUE ([o_distrrecid], [o_hierarchytype]),
                                CONSTRAINT rev_curr_hierarchy_fk2 FOREIGN KEY ([o_distrrecid]) references [rev_distr_records]([o_distrrecid])
                                );",
                        @"
                            create index i_rev_curr_hierarchy_1 on rev_curr_hierarchy (
                                [o_hierarchytype] asc,
                                [o_parentguid] asc
                                );"
                        ),
                    DbSqlServerObject.Define("rev_event_assgnmt",
                        @"
                            create table rev_event_assgnmt (
                                [o_eventid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_distrrecid] [numeric](20,0) NOT NULL,
                                [o_subscrid] [numeric](20,0) NOT NULL,
                                [o_ispublished] [char](1) NOT NULL,
                                [o_eventorigin] [char](1) NOT NULL,
                                [o_sourcerecord] [numeric](20,0) NOT NULL,
                                [o_sourcerevision] [numeric](20,0) NOT NULL,
                                [o_eventtimestamp] [datetime2] NOT NULL,
                                CONSTRAINT rev_event_assgnmt_pk PRIMARY KEY ([o_subscrid], [o_ispublished], [o_eventid]),
                                CONSTRAINT rev_event_assgnmt_uk0 UNIQUE ([o_eventid]),
                                CONSTRAINT rev_event_assgnmt_ch1 CHECK ([o_sourcerecord] = 0 or [o_eventorigin] = '+' or [o_eventorigin] = '-'),
                                CONSTRAINT rev_event_assgnmt_ch2 CHECK ([o_sourcerecord] <> 0 or ([o_eventorigin] <> '+' and [o_eventorigin] <> '-')),
                                CONSTRAINT rev_event_assgnmt_ch3 CHECK ([o_ispublished] = 'Y' or [o_ispublished] = 'N'),
                                CONSTRAINT rev_event_assgnmt_uk UNIQUE ([o_distrrecid], [o_sourcerecord], [o_subscrid]),
                                CONSTRAINT rev_event_assgnmt_fk FOREIGN KEY ([o_distrrecid]) references [rev_distr_records]([o_distrrecid])
                                );"
                        ),
                    DbSqlServerObject.Define("rev_distr_queue",
                        @"
                            create table rev_distr_queue (
                                [o_entryid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_processtype] [char](1) NOT NULL,
                                [o_distrrecid] [numeric](20,0) NOT NULL,
                                [o_revoper] [char](1) NOT NULL,
                                [o_subscrid] [numeric](20,0) NULL,
                                [o_revseqno] [numeric](20,0) NOT NULL,
                                [o_revtime] [datetime2] NOT NULL,
                                [o_ordinalno] [numeric](20,0) NOT NULL,
                                [o_sourcerecord] [numeric](20,0) NOT NULL,
                                CONSTRAINT rev_distr_queue_pk PRIMARY KEY ([o_entryid]),
                                CONSTRAINT rev_distr_queue_fk FOREIGN KEY ([o_distrrecid]) references [rev_distr_records]([o_distrrecid]),
                                CONSTRAINT rev_distr_queue_fk1 FOREIGN KEY ([o_subscrid]) references [rev_subscriber]([o_subscrid]),
                                CONSTRAINT rev_distr_queue_ch1 CHECK ([o_sourcerecord] = 0 or [o_revoper] = '+' or [o_revoper] = '-'),
                                CONSTRAINT rev_distr_queue_ch2 CHECK ([o_sourcerecord] <> 0 or ([o_revoper] <> '+' and [o_revoper] <> '-'))
                                );",
                        @"
                            create index i_rev_distr_queue_1 on rev_distr_queue (
                                [o_distrrecid] asc
                                );",
                        @"
                            create index i_rev_distr_queue_2 on rev_distr_queue (
                                [o_ordinalno] asc
                                );"
                        ),
                    DbSqlServerObject.Define("rev_gc_queue",
                        @"
                            create table rev_gc_queue (
                                [o_entryid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_objguid] [uniqueidentifier] NOT NULL,
                                [o_distrrecid] [numeric](20,0) NOT NULL,
                                [o_lockeduntil] [datetime2] NOT NULL,
                                CONSTRAINT rev_gc_queue_pk PRIMARY KEY ([o_entryid])
                                );",
                        @"
                            create index i_rev_gc_queue_1 on rev_gc_queue (
                                [o_objguid] asc,
                                [o_distrrecid] asc
                                );"
                        ),
                    DbSqlServerObject.Define("rev_push_queue",
                        @"
                            create table rev_push_queue (
                                [o_entryid] [numeric](20,0) IDENTITY(1,1) NOT NULL,
                                [o_subscrid] [numeric](20,0) NOT NULL,
                                [o_eventid] [numeric](20,0) NOT NULL,
                                [o_lockeduntil] [datetime2] NOT NULL,
                                CONSTRAINT rev_push_queue_uk0 UNIQUE ([o_subscrid], [o_eventid]),
                                CONSTRAINT rev_push_queue_pk PRIMARY KEY ([o_entryid]),
                                CONSTRAINT rev_push_queue_fk FOREIGN KEY ([o_eventid]) references [rev_event_assgnmt]([o_eventid])
                                );"
                        ),
                    DbSqlServerObject.Define("rev_source_repos",
                        @"
                            create table rev_source_repos (
                                [o_sourceguid] [uniqueidentifier] NOT NULL,
                                [o_name] [nvarchar](512) NOT null,
                                CONSTRAINT rev_source_repos_pk PRIMARY KEY ([o_sourceguid])
                                );",
                        @"
                            insert into rev_source_repos ([o_sourceguid], [o_name]) 
                                values (N'281fc0f1-e3db-4070-a28a-c528eee208df', N'Unclaimed project hub');"
                        ),
                    DbSqlServerObject.Define("rev_project_space",
                        @"
                            create table rev_project_space (
                                [o_spaceguid] [uniqueidentifier] NOT NULL,
                                [o_updatetimestamp] [datetime2] NOT NULL,
                                CONSTRAINT rev_project_space_pk PRIMARY KEY ([o_spaceguid])
                                );"
                        ),
                };
            }
        }
    }
}
