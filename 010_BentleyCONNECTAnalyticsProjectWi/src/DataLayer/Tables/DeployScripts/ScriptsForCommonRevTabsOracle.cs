/*
 * Supplies the Oracle DDL and PL/SQL from which the shared deploy base builds the
 * revision-tracking schema: tables, indexes, two sequences, object and collection types, and one
 * package. DbObjectList builds a new DbObject array on every read, and each entry pairs an object
 * name with one or more SQL texts. Entries are ordered so that referenced tables and types come
 * before the objects that use them. Package procedures lock and update rev_subscriber rows and
 * return them as cursors, create_events_get_cursor inserts event rows and returns those not
 * rejected with SQLCODE -1, and to_xml turns a cursor into attribute-style XML. Package variables
 * hold per-session revision counters and a buffer of row records keyed by name.
 */
using System.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Subscriber rows follow a chain of rev_subscriber checks: every flag is 'Y' or 'N', active
    /// requires ready, ready requires enabled, and a start timestamp is allowed only while active.
    /// The package procedures move rows along that chain. enable_subscription and
    /// enable_subscription_ext set enabled, and set_root_subscriptions_ready sets ready on enabled
    /// rows. activate_subscription sets only active, so it fails on a row that is not yet ready.
    /// activate_subscription_sync sets ready and active together but still needs the row enabled.
    /// disable_subscription clears all three flags and the start time in one update, so no check is
    /// broken midway.
    /// </summary>
    internal class ScriptsForCommonRevTabsOracle : ScriptsForCommonRevTabs
    {
        /// <summary>
        /// Passes the flag straight to the base class. This subclass keeps no state of its own and
        /// only supplies the object list.
        /// </summary>
        public ScriptsForCommonRevTabsOracle(bool honorStaysAfterUndeploy)
            : base(honorStaysAfterUndeploy) { }

        /// <summary>
        /// Foreign keys set the order. rev_object_types comes before rev_distr_records and
        /// rev_inventory_status. rev_distr_records comes before rev_curr_hierarchy,
        /// rev_event_assgnmt and rev_distr_queue, and rev_subscriber also comes before
        /// rev_distr_queue. rev_event_assgnmt comes before rev_push_queue. rev_subscriber_t and
        /// rev_event_assgnmt_t come before their collection types. Both collections and
        /// rev_object_id_seq come before the package, whose body casts into those collections and
        /// reads the sequence's NextVal. If the array runs in order, moving a referenced entry
        /// after its user makes that user's CREATE fail or leaves it invalid.
        /// </summary>
        protected override DbObject[] DbObjectList
        {
            // Both sequence blocks run CREATE SEQUENCE through EXECUTE IMMEDIATE and re-raise
            // every error except SQLCODE -955, Oracle's code for a name already in use, so
            // rerunning the deploy keeps an existing sequence. rev_inventory_status fills
            // o_lastid1 to o_lastid3 from left to right: lastid3 needs lastid2, and lastid2 needs
            // lastid1. In rev_event_assgnmt and rev_distr_queue, a zero o_sourcerecord goes with
            // an origin or operation other than '+' or '-', and a nonzero one requires '+' or '-'.
            // rev_push_queue holds each event once per subscriber, and rev_curr_hierarchy holds
            // one parent per object and hierarchy type.
            get
            {
                // get_next_rev reads the UTC time to the millisecond as the digits YYMMDDHH24MISS
                // plus three fraction digits. It multiplies that value by 100 and adds a counter
                // that resets to 1 at each new millisecond: with a time value of 123, two calls in
                // the same millisecond return 12301 and then 12302. get_curr_rev returns the same
                // value without advancing the counter unless the millisecond has changed. The
                // subscription procedures lock matching rows, some with SKIP LOCKED so parallel
                // callers take disjoint rows. They update those rows by ROWID and return them
                // through get_subscription_cursor, which orders columns as subscrid, rootobjguid,
                // name, subscrguid, the flags, revseqno, starttimestamp and updatetimestamp. No
                // match gives an empty cursor.
                return new DbObject[]
                {
                    DbOracleObject.DefinePermanent ("rev_repository_info",
                        @"
                            CREATE TABLE rev_repository_info (
                                o_rowid NUMBER(20,0) NOT NULL,
                                o_paramguid RAW(16) NOT NULL,
                                o_paramvalue NVARCHAR2(512) NOT null,
                                CONSTRAINT rev_repository_info_pk PRIMARY KEY (o_rowid),
                                CONSTRAINT rev_repository_info_uk UNIQUE (o_paramguid)
                                )"
                        ),

                    DbOracleObject.DefineUndeployCleanupCmd ("rev_repository_info",
                        @"delete from rev_repository_info where o_paramguid <> HEXTORAW('9C7726CF87451747A8D6365DFB27956F')"
                        ),

                    DbOracleObject.DefineSequence ("rev_capute_id_seq",
                        @"BEGIN
                           EXECUTE IMMEDIATE 'CREATE SEQUENCE rev_capute_id_seq START WITH 1';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -955 THEN
                                 RAISE;
                              END IF;
                        END;"
                        ),

                    DbOracleObject.DefinePermanentSequence ("rev_object_id_seq",
                        @"BEGIN
                           EXECUTE IMMEDIATE 'CREATE SEQUENCE rev_object_id_seq START WITH 1';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -955 THEN
                                 RAISE;
                              END IF;
                        END;"
                        ),

                    DbOracleObject.Define ("rev_subscriber",
                        @"
                            create table rev_subscriber (
                                o_subscrid NUMBER(20,0) NOT NULL,
                                o_rootobjguid RAW(16) NOT NULL,
                                o_subscrguid RAW(16) NULL,
                                o_name NVARCHAR2(512) NOT null,
                                o_isenabled CHAR(1) NOT NULL,
                                o_isready CHAR(1) NOT NULL,
                                o_isactive CHAR(1) NOT NULL,
                                o_ispublished CHAR(1) NOT NULL,
                                o_revseqno NUMBER(20,0) NOT NULL,
                                o_updatetimestamp TIMESTAMP NOT NULL,
                                o_starttimestamp TIMESTAMP NULL,
                                o_rechecktimestamp TIMESTAMP NULL,
                                CONSTRAINT rev_subscriber_pk PRIMARY KEY (o_subscrid),
                                CONSTRAINT rev_subscriber_uk UNIQUE (o_subscrguid),
                                CONSTRAINT rev_subscriber_ch1 CHECK (o_isenabled = 'Y' or o_isenabled = 'N'),
                                CONSTRAINT rev_subscriber_ch2 CHECK (o_isready = 'Y' or o_isready = 'N'),
                                CONSTRAINT rev_subscriber_ch3 CHECK (o_isactive = 'Y' or o_isactive = 'N'),
                                CONSTRAINT rev_subscriber_ch4 CHECK (o_isactive = 'N' or o_isready = 'Y'),
                                CONSTRAINT rev_subscriber_ch5 CHECK (o_isready = 'N' or o_isenabled = 'Y'),
                                CONSTRAINT rev_subscriber_ch6 CHECK (o_starttimestamp is null or o_isactive = 'Y'),
                                CONSTRAINT rev_subscriber_ch7 CHECK (o_ispublished = 'Y' or o_ispublished = 'N')
                                )"
                        ),

                    DbOracleObject.DefineType ("rev_subscriber_t",
                        @"
                            CREATE TYPE rev_subscriber_t AS OBJECT (
                                o_subscrid NUMBER(20,0),
                                o_rootobjguid RAW(16),
                                o_subscrguid RAW(16),
                                o_name NVARCHAR2(512),
                                o_isenabled CHAR(1),
                                o_isready CHAR(1),
                                o_isactive CHAR(1),
                                o_ispublished CHAR(1),
                                o_revseqno NUMBER(20,0),
                                o_updatetimestamp TIMESTAMP,
                                o_starttimestamp TIMESTAMP,
                                o_rechecktimestamp TIMESTAMP
                                )"
                        ),

                    DbOracleObject.DefineType ("rev_subscriber_tt",
                        @"CREATE TYPE rev_subscriber_tt IS TABLE OF rev_subscriber_t"
                        ),

                    DbOracleObject.DefineType ("rev_id_tt",
                        @"CREATE TYPE rev_id_tt IS TABLE OF NUMBER(20,0)"
                        ),

                    DbOracleObject.DefineType ("rev_rowid_tt",
                        @"CREATE TYPE rev_rowid_tt IS TABLE OF CHAR(18)"
                        ),

                    DbOracleObject.DefineType ("rev_guid_tt",
                        "CREATE TYPE rev_guid_tt IS TABLE OF RAW(16)"
                        ),

                    DbOracleObject.Define ("rev_object_types",
                        @"
                            create table rev_object_types (
                                o_objtypeid NUMBER(20,0) NOT NULL,
                                o_objtypename VARCHAR2(1024) NOT NULL,
                                CONSTRAINT rev_object_types_pk PRIMARY KEY (o_objtypeid),
                                CONSTRAINT rev_object_types_uk UNIQUE (o_objtypename)
                                )"
                        ),

                    DbOracleObject.Define ("rev_distr_records",
                        @"
                            create table rev_distr_records (
                                o_distrrecid NUMBER(20,0) NOT NULL,
                                o_revseqno NUMBER(20,0) NOT NULL,
                                o_ordinalno NUMBER(20,0) NOT NULL,
                                o_objtypeid NUMBER(20,0) NOT NULL,
                                o_objguid RAW(16) NOT NULL,
                                o_body CLOB NULL,
                                CONSTRAINT rev_distr_records_pk PRIMARY KEY (o_distrrecid),
                                CONSTRAINT rev_distr_records_uk UNIQUE (o_objguid, o_ordinalno),
                                CONSTRAINT rev_distr_records_fk FOREIGN KEY (o_objtypeid) REFERENCES rev_object_types(o_objtypeid)
                                )",

                        @"
                            create unique index i_rev_distr_records_1 on rev_distr_records (
                                o_objguid asc,
                                o_distrrecid asc
                                )"
                        ),

                    DbOracleObject.Define ("rev_inventory_status",
                        @"
                            create table rev_inventory_status (
                                o_objtypeid NUMBER(20,0) NOT NULL,
                                o_iscomplete CHAR(1) NOT NULL,
                                o_lastid1 CHAR(36) NULL,
                                o_lastid2 CHAR(36) NULL,
                                o_lastid3 CHAR(36) NULL,
                                o_maxunionrev NUMBER(20,0) NULL,
                                o_maxunionordinal NUMBER(20,0) NULL,
                                o_count_processed NUMBER(20,0) NOT NULL,
                                o_count_expected NUMBER(20,0) NOT NULL,
                                CONSTRAINT rev_inventory_ch1 CHECK (o_lastid1 is not null or (o_lastid2 is null and o_lastid3 is null)),
                                CONSTRAINT rev_inventory_ch2 CHECK (o_lastid2 is not null or o_lastid3 is null),
                                CONSTRAINT rev_inventory_pk PRIMARY KEY (o_objtypeid),
                                CONSTRAINT rev_inventory_fk FOREIGN KEY (o_objtypeid) REFERENCES rev_object_types(o_objtypeid)
                                )"
                        ),

                    DbOracleObject.Define ("rev_curr_hierarchy",
                        @"
                            create table rev_curr_hierarchy (
                                o_objguid RAW(16) NOT NULL,
                                o_distrrecid NUMBER(20,0) NOT NULL,
                                o_parentguid RAW(16) NOT NULL,
                                o_hierarchytype NUMBER(20,0) NOT NULL,
                                CONSTRAINT rev_curr_hierarchy_pk PRIMARY KEY (o_objguid, o_hierarchytype),
                                CONSTRAINT rev_curr_hierarchy_uk UNIQUE (o_distrrecid, o_hierarchytype),
                                CONSTRAINT rev_curr_hierarchy_fk2 FOREIGN KEY (o_distrrecid) REFERENCES rev_distr_records(o_distrrecid)
                                )",

                        @"
                            create index i_rev_curr_hierarchy_1 on rev_curr_hierarchy (
                                o_hierarchytype asc,
                                o_parentguid asc
                                )"
                        ),

                    DbOracleObject.Define ("rev_event_assgnmt",
                        @"
                            create table rev_event_assgnmt (
                                o_eventid NUMBER(20,0) NOT NULL,
                                o_distrrecid NUMBER(20,0) NOT NULL,
                                o_subscrid NUMBER(20,0) NOT NULL,
                                o_ispublished CHAR(1) NOT NULL,
                                o_eventorigin CHAR(1) NOT NULL,
                                o_sourcerecord NUMBER(20,0) NOT NULL,
                                o_sourcerevision NUMBER(20,0) NOT NULL,
                                o_eventtimestamp TIMESTAMP NOT NULL,
                                CONSTRAINT rev_event_assgnmt_pk PRIMARY KEY (o_subscrid, o_ispublished, o_eventid),
                                CONSTRAINT rev_event_assgnmt_uk0 UNIQUE (o_eventid),
                                CONSTRAINT rev_event_assgnmt_ch1 CHECK (o_sourcerecord = 0 or o_eventorigin = '+' or o_eventorigin = '-'),
                                CONSTRAINT rev_event_assgnmt_ch2 CHECK (o_sourcerecord <> 0 or (o_eventorigin <> '+' and o_eventorigin <> '-')),
                                CONSTRAINT rev_event_assgnmt_ch3 CHECK (o_ispublished = 'Y' or o_ispublished = 'N'),
                                CONSTRAINT rev_event_assgnmt_uk UNIQUE (o_distrrecid, o_sourcerecord, o_subscrid),
                                CONSTRAINT rev_event_assgnmt_fk FOREIGN KEY (o_distrrecid) REFERENCES rev_distr_records(o_distrrecid)
                                )"
                        ),

                    DbOracleObject.DefineType ("rev_event_assgnmt_t",
                        @"CREATE TYPE rev_event_assgnmt_t AS OBJECT (
                                o_eventid NUMBER(20,0),
                                o_distrrecid NUMBER(20,0),
                                o_subscrid NUMBER(20,0),
                                o_ispublished CHAR(1),
                                o_eventorigin CHAR(1),
                                o_sourcerecord NUMBER(20,0),
                                o_sourcerevision NUMBER(20,0),
                                o_eventtimestamp TIMESTAMP
                                )"
                        ),

                    DbOracleObject.DefineType ("rev_event_assgnmt_tt",
                        @"CREATE TYPE rev_event_assgnmt_tt IS TABLE OF rev_event_assgnmt_t"
                        ),

                    DbOracleObject.Define ("rev_distr_queue",
                        @"
                            create table rev_distr_queue (
                                o_entryid NUMBER(20,0) NOT NULL,
                                o_processtype CHAR(1) NOT NULL,
                                o_distrrecid NUMBER(20,0) NOT NULL,
                                o_revoper CHAR(1) NOT NULL,
                                o_subscrid NUMBER(20,0) NULL,
                                o_revseqno NUMBER(20,0) NOT NULL,
                                o_revtime TIMESTAMP NOT NULL,
                                o_ordinalno NUMBER(20,0) NOT NULL,
                                o_sourcerecord NUMBER(20,0) NOT NULL,
                                CONSTRAINT rev_distr_queue_pk PRIMARY KEY (o_entryid),
                                CONSTRAINT rev_distr_queue_fk FOREIGN KEY (o_distrrecid) REFERENCES rev_distr_records(o_distrrecid),
                                CONSTRAINT rev_distr_queue_fk1 FOREIGN KEY (o_subscrid) REFERENCES rev_subscriber(o_subscrid),
                                CONSTRAINT rev_distr_queue_ch1 CHECK (o_sourcerecord = 0 or o_revoper = '+' or o_revoper = '-'),
                                CONSTRAINT rev_distr_queue_ch2 CHECK (o_sourcerecord <> 0 or (o_revoper <> '+' and o_revoper <> '-'))
                                )",

                        @"
                            create index i_rev_distr_queue_1 on rev_distr_queue (
                                o_distrrecid asc
                                )",

                        @"
                            create index i_rev_distr_queue_2 on rev_distr_queue (
                                o_ordinalno asc
                                )"
                        ),

                    DbOracleObject.Define ("rev_gc_queue",
                        @"
                            create table rev_gc_queue (
                                o_entryid NUMBER(20,0) NOT NULL,
                                o_objguid RAW(16) NOT NULL,
                                o_distrrecid NUMBER(20,0) NOT NULL,
                                o_lockeduntil TIMESTAMP NOT NULL,
                                CONSTRAINT rev_gc_queue_pk PRIMARY KEY (o_entryid)
                                )",

                        @"
                            create index i_rev_gc_queue_1 on rev_gc_queue (
                                o_objguid asc,
                                o_distrrecid asc
                                )"
                        ),
                    DbOracleObject.Define ("rev_push_queue",
                        @"
                            create table rev_push_queue (
                                o_entryid NUMBER(20,0) NOT NULL,
                                o_subscrid NUMBER(20,0) NOT NULL,
                                o_eventid NUMBER(20,0) NOT NULL,
                                o_lockeduntil TIMESTAMP NOT NULL,
                                CONSTRAINT rev_push_queue_uk0 UNIQUE (o_subscrid, o_eventid),
                                CONSTRAINT rev_push_queue_pk PRIMARY KEY (o_entryid),
                                CONSTRAINT rev_push_queue_fk FOREIGN KEY (o_eventid) REFERENCES rev_event_assgnmt(o_eventid)
                                )"
                        ),

                    DbOracleObject.Define ("rev_source_repos",
                        @"
                            create table rev_source_repos (
                                o_sourceguid RAW(16) NOT NULL,
                                o_name NVARCHAR2(512) NOT null,
                                CONSTRAINT rev_source_repos_pk PRIMARY KEY (o_sourceguid)
                                )",
                        @"
                            insert into rev_source_repos (o_sourceguid, o_name) 
                                values (HEXTORAW('F1C01F28DBE37040A28AC528EEE208DF'), N'Unclaimed project hub')"
                        ),

                    DbOracleObject.Define ("rev_project_space",
                        @"
                            create table rev_project_space (
                                o_spaceguid CHAR(36) NOT NULL,
                                o_updatetimestamp TIMESTAMP NOT NULL,
                                CONSTRAINT rev_project_space_pk PRIMARY KEY (o_spaceguid)
                                )"
                        ),

                    DbOracleObject.DefinePackace ("rev_record_package",
                        @"CREATE PACKAGE rev_record_package IS
                            TYPE type_rev_data IS RECORD (row_id ROWID, time TIMESTAMP, oper CHAR, id_val NUMBER);
                            TYPE type_id_table IS TABLE OF type_rev_data INDEX BY BINARY_INTEGER;
                            TYPE type_env_data IS RECORD (id_table type_id_table, len BINARY_INTEGER);
                            PROCEDURE clear (tabName STRING);
                            FUNCTION getIds (tabName STRING) RETURN type_env_data;
                            PROCEDURE pushId (tabName STRING, row_id ROWID, time TIMESTAMP, oper CHAR, id_val NUMBER);
                            FUNCTION to_xml (p_rc in sys_refcursor) RETURN CLOB;
                            FUNCTION get_next_rev RETURN NUMBER;
                            FUNCTION get_curr_rev RETURN NUMBER;
                            PROCEDURE activate_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE activate_subscription_sync (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE enable_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE enable_subscription_ext (id_val NUMBER, name VARCHAR2, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE disable_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE touch_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE set_root_subscriptions_ready (ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE ensure_subscription (subscrguid RAW, name VARCHAR2, guid RAW, isenabled CHAR, ispublished CHAR, updexisting CHAR, wasenabled OUT CHAR, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            PROCEDURE get_subscriptions_for_mnt (maxAge NUMBER, maxRows NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR);
                            FUNCTION create_events_get_cursor (missed_events IN OUT NOCOPY rev_event_assgnmt_tt) RETURN SYS_REFCURSOR;
                            END;",

                        @"CREATE PACKAGE BODY rev_record_package IS
                            TYPE type_env_datas IS TABLE OF type_env_data INDEX BY VARCHAR(256);
                            m_env_datas type_env_datas;
                            m_lastts NUMBER := null;
                            m_lastrev NUMBER := 0;
                            m_xlt XMLTYPE := XMLTYPE.createxml('<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">
                                        <xsl:template match=""INVENTORY"">
                                          <INVENTORY><xsl:apply-templates/> </INVENTORY>
                                        </xsl:template>
                                        <xsl:template match=""ROW"">
                                          <r>
                                            <xsl:for-each select=""*"">
                                              <xsl:attribute name=""{name()}"">
                                                <xsl:value-of select=""normalize-space(.)""/>
                                              </xsl:attribute>
                                            </xsl:for-each>
                                          </r>
                                        </xsl:template>
                                      </xsl:stylesheet>');

                            PROCEDURE clear (tabName STRING) IS
                            BEGIN
                                m_env_datas (tabName).len := 0;
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE pushId (tabName STRING, row_id ROWID, time TIMESTAMP, oper CHAR, id_val NUMBER) IS
                                rec type_env_data;
                                ent type_id_table;
                            BEGIN
                                IF m_env_datas.EXISTS(tabName) THEN
                                    rec := m_env_datas(tabName);
                                    rec.len := rec.len + 1;
                                ELSE
                                    rec.len := 1;
                                END IF;
                                
                                rec.id_table (rec.len).row_id := row_id;
                                rec.id_table (rec.len).time := time;
                                rec.id_table (rec.len).oper := oper;
                                rec.id_table (rec.len).id_val := id_val;
                                
                                m_env_datas(tabName) := rec;
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            FUNCTION getIds (tabName STRING) RETURN type_env_data IS
                            BEGIN
                              RETURN m_env_datas(tabName);
                            END;
                            
                            FUNCTION to_xml (p_rc in sys_refcursor) RETURN CLOB IS
                                x xmltype;
                                xt xmltype;
                                qryCtx DBMS_XMLGEN.ctxHandle;
                            BEGIN
                                qryCtx := DBMS_XMLGEN.NEWCONTEXT (p_rc);
                                x := DBMS_XMLGEN.GETXMLTYPE(qryCtx);
                                DBMS_XMLGEN.closeContext( qryCtx );
                                SELECT XMLTRANSFORM(x, m_xlt) INTO xt FROM DUAL;
                                RETURN xt.getClobVal();
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            FUNCTION get_next_rev RETURN NUMBER IS
                                ts NUMBER;
                            BEGIN
                                SELECT to_number(to_char(SYS_EXTRACT_UTC(SYSTIMESTAMP),'YYMMDDHH24MISSff3')) INTO ts from dual;
                                IF (m_lastts = ts) THEN
                                    m_lastrev := m_lastrev + 1;
                                ELSE
                                    m_lastts := ts;
                                    m_lastrev := 1;
                                END IF;
                                RETURN m_lastts * 100 + m_lastrev;
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            FUNCTION get_curr_rev RETURN NUMBER IS
                                ts NUMBER;
                            BEGIN
                                SELECT to_number(to_char(SYS_EXTRACT_UTC(SYSTIMESTAMP),'YYMMDDHH24MISSff3')) INTO ts from dual;
                                IF (m_lastts IS NULL OR m_lastts <> ts) THEN
                                    m_lastts := ts;
                                    m_lastrev := 1;
                                END IF;
                                RETURN m_lastts * 100 + m_lastrev;
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            FUNCTION get_subscription_cursor (candidates dbms_sql.urowid_table) RETURN SYS_REFCURSOR IS
                                ret_records rev_subscriber_tt;
                                ret_cursor SYS_REFCURSOR;
                            BEGIN
                                ret_records := rev_subscriber_tt();
                                FOR i IN 1..candidates.count LOOP
                                    ret_records.extend(1);
                                    SELECT rev_subscriber_t(
                                              o_subscrid,
                                              o_rootobjguid,
                                              o_subscrguid,
                                              o_name,
                                              o_isenabled,
                                              o_isready,
                                              o_isactive,
                                              o_ispublished,
                                              o_revseqno,
                                              o_updatetimestamp,
                                              o_starttimestamp,
                                              o_rechecktimestamp)
                                    INTO ret_records(i)
                                    FROM rev_subscriber
                                    WHERE ROWID = candidates(i);
                                  END LOOP;
                                  
                                OPEN ret_cursor FOR 
                                        SELECT  o_subscrid,
                                                o_rootobjguid,
                                                o_name,
                                                o_subscrguid,
                                                o_isenabled,
                                                o_isready,
                                                o_isactive,
                                                o_ispublished,
                                                o_revseqno,
                                                o_starttimestamp,
                                                o_updatetimestamp
                                        FROM table(cast (ret_records as rev_subscriber_tt));
                                return ret_cursor;
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            FUNCTION create_events_get_cursor (missed_events IN OUT NOCOPY rev_event_assgnmt_tt) RETURN SYS_REFCURSOR IS
                                ret_cursor SYS_REFCURSOR;
                                lasti NUMBER := 0;
                            BEGIN
                                IF missed_events.LAST IS NOT NULL THEN
                                  lasti := missed_events.LAST;
                                END IF;
                                FOR i IN 1 .. lasti LOOP
                                    BEGIN
                                        INSERT INTO rev_event_assgnmt (
                                                o_eventid,
                                                o_distrrecid,
                                                o_subscrid,
                                                o_ispublished,
                                                o_eventorigin,
                                                o_sourcerecord,
                                                o_sourcerevision,
                                                o_eventtimestamp)
                                            VALUES (missed_events(i).o_eventid,
                                                missed_events(i).o_distrrecid,
                                                missed_events(i).o_subscrid,
                                                missed_events(i).o_ispublished,
                                                missed_events(i).o_eventorigin,
                                                missed_events(i).o_sourcerecord,
                                                missed_events(i).o_sourcerevision,
                                                missed_events(i).o_eventtimestamp);
                                        EXCEPTION WHEN OTHERS THEN
                                            IF SQLCODE != -1 THEN
                                                RAISE;
                                            END IF;
                                            missed_events.delete(i);
                                    END;
                                END LOOP;
                                OPEN ret_cursor 
                                    FOR SELECT  o_eventid,
                                                o_distrrecid,
                                                o_subscrid,
                                                o_ispublished,
                                                o_eventorigin,
                                                o_sourcerecord,
                                                o_sourcerevision,
                                                o_eventtimestamp 
                                    FROM TABLE(CAST (missed_events AS rev_event_assgnmt_tt));
                                return ret_cursor;
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE activate_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_isactive <> N'Y' and o_subscrid = id_val
                                        FOR UPDATE OF o_isactive, o_starttimestamp, o_updatetimestamp;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_isactive = N'Y', o_starttimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP), o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE set_root_subscriptions_ready (ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_isenabled = N'Y' and o_isready <> N'Y'
                                        FOR UPDATE OF o_isready, o_updatetimestamp
                                        SKIP LOCKED;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_isready = N'Y', o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE activate_subscription_sync (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_isactive <> N'Y' and o_subscrid = id_val
                                        FOR UPDATE OF o_isactive, o_isready, o_starttimestamp, o_updatetimestamp;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_isactive = N'Y', o_isready = N'Y', o_starttimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP), o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE enable_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_isenabled = N'N' and o_subscrid = id_val
                                        FOR UPDATE OF o_isenabled, o_updatetimestamp;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_isenabled = N'Y', o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE get_subscriptions_for_mnt (maxAge NUMBER, maxRows NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE (o_rechecktimestamp IS NULL 
                                            OR (SYS_EXTRACT_UTC(SYSTIMESTAMP) - o_rechecktimestamp) > NUMTODSINTERVAL(maxAge, 'MINUTE'))
                                        AND ROWNUM <= maxRows
                                        FOR UPDATE OF o_rechecktimestamp
                                        SKIP LOCKED;

                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_rechecktimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE ensure_subscription (subscrguid RAW, name VARCHAR2, guid RAW, isenabled CHAR, ispublished CHAR, updexisting CHAR, wasenabled OUT CHAR, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                                row_id ROWID;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_subscrguid = subscrguid
                                        FOR UPDATE;
                                IF candidates.count = 1  THEN
                                    SELECT o_isenabled INTO wasenabled FROM rev_subscriber WHERE ROWID = candidates(1);
                                    IF updexisting = 'Y' THEN
                                        UPDATE rev_subscriber
                                            SET o_isenabled = N'Y', o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                            WHERE ROWID = candidates(1);
                                    END IF;
                                ELSE
                                    INSERT INTO rev_subscriber (o_subscrid, o_revseqno, o_name, o_subscrguid, o_rootobjguid, o_isenabled, o_isready, o_isactive, o_ispublished, o_updatetimestamp) 
                                    VALUES (rev_object_id_seq.NextVal, get_next_rev(), name, subscrguid, guid, isenabled, N'N', N'N', ispublished, SYS_EXTRACT_UTC(SYSTIMESTAMP))
                                    RETURNING ROWID INTO row_id;
                                    SELECT row_id BULK COLLECT INTO candidates FROM DUAL;
                                END IF;
                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE enable_subscription_ext (id_val NUMBER, name VARCHAR2, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_isenabled = N'N' and o_subscrid = id_val
                                        FOR UPDATE OF o_isenabled, o_name, o_updatetimestamp;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_isenabled = N'Y', o_name = name, o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE disable_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_isenabled = N'Y' and o_subscrid = id_val
                                        FOR UPDATE OF o_isenabled, o_isready, o_isactive, o_starttimestamp, o_updatetimestamp;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_isenabled = N'N', o_isready = N'N', o_isactive = N'N', o_starttimestamp = null, o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                            PROCEDURE touch_subscription (id_val NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR) AS
                                ret_records rev_subscriber_tt;
                                candidates dbms_sql.urowid_table;
                            BEGIN
                                SELECT ROWID BULK COLLECT INTO candidates 
                                        FROM rev_subscriber 
                                        WHERE o_subscrid = id_val
                                        FOR UPDATE OF o_updatetimestamp
                                        SKIP LOCKED;
                                        
                                FORALL i IN 1..candidates.count
                                    UPDATE rev_subscriber
                                          SET o_updatetimestamp = SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                          WHERE ROWID = candidates(i);

                                ret_cursor := get_subscription_cursor (candidates);
                            END;
                            ------------------------------------------------------------------------------------------------------------
                        END;")
                };
            }
        }
    }
}
