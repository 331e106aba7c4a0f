/*
 * Checks the upload plug-in. GetConnectedSource turns a pluginConfiguration element into a source
 * whose private fields hold the DMS and transmittals connection strings and the audit-trail
 * switch. It refuses a null element or a missing or unknown dbtype. Other tests check the
 * scheduled task name and argument checks, call the private PushToSink by reflection to see how
 * records are wrapped, and run an ODS class phase-two processor against in-memory SQLite to see a
 * deleted class's hierarchy row removed.
 */
using System;
using System.Reflection;
using System.Xml;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Mono.Data.Sqlite;
using Xunit;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.Tests
{
    public class UploadPluginTests
    {
        /// <summary>
        /// Wraps the given child elements in a pluginConfiguration root and returns that root, the
        /// form GetConnectedSource takes.
        /// </summary>
        private static XmlElement Source(string inner)
        {
            var doc = new XmlDocument();
            doc.LoadXml("<pluginConfiguration>" + inner + "</pluginConfiguration>");
            return doc.DocumentElement;
        }

        /// <summary>
        /// Reads a private instance field by name. If the field is renamed, GetField returns null
        /// and the GetValue call throws NullReferenceException, so these tests depend on the
        /// source's field names.
        /// </summary>
        private static object Field(object source, string name)
        {
            return source.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(source);
        }

        [Fact]
        public void SourceXmlGivesTheDmsAndTransmittalsConnections()
        {
            var source = new UploadPlugin().GetConnectedSource(Source(
                "<dbtype>SqlServer</dbtype><server>db1</server><user>pw</user><password>s3cret</password><catalog>dms</catalog>" +
                "<sendAuditTrail>y</sendAuditTrail>" +
                "<transmittalsServer><server>db2</server><user>tr</user><password>t0p</password><catalog>tms</catalog></transmittalsServer>"));

            // For SqlServer the string lists Data Source, Initial Catalog, User ID and Password in
            // that order with a trailing semicolon. The nested transmittalsServer element yields
            // the second string the same way.
            Assert.Equal("Data Source=db1;Initial Catalog=dms;User ID=pw;Password=s3cret;", Field(source, "m_connectionStringDms"));
            // A sendAuditTrail value of y turns the switch on, and without the element it stays
            // off.
            Assert.Equal(true, Field(source, "m_processDmsAuditTrail"));
            Assert.Equal("Data Source=db2;Initial Catalog=tms;User ID=tr;Password=t0p;", Field(source, "m_connectionStringTms"));
            Assert.Equal(1016, source.BentleyProductId);
        }

        [Fact]
        public void OracleSourceHasNoCatalogAndNoTransmittalsWithoutItsServer()
        {
            var source = new UploadPlugin().GetConnectedSource(Source(
                "<dbtype>Oracle</dbtype><server>ora1</server><user>pw</user><password>s3cret</password><catalog>ignored</catalog>"));

            // With Oracle the catalog element is ignored and Initial Catalog is left out. Without
            // a transmittalsServer element the transmittals string stays null.
            Assert.Equal("Data Source=ora1;User ID=pw;Password=s3cret;", Field(source, "m_connectionStringDms"));
            Assert.Equal(false, Field(source, "m_processDmsAuditTrail"));
            Assert.Null(Field(source, "m_connectionStringTms"));
        }

        [Fact]
        public void MissingSourceOrDatabaseTypeIsRefused()
        {
            Assert.Throws<ArgumentNullException>(() => new UploadPlugin().GetConnectedSource(null));
            // A missing dbtype and an unknown one both throw NotImplementedException rather than
            // an argument exception.
            Assert.Throws<NotImplementedException>(() => new UploadPlugin().GetConnectedSource(Source("<server>db1</server>")));
            Assert.Throws<NotImplementedException>(() => new UploadPlugin().GetConnectedSource(Source("<dbtype>Sybase</dbtype><server>db1</server>")));
        }

        [Fact]
        public void OnlyTheCollectionTaskIsScheduledAndRun()
        {
            var plugin = new UploadPlugin();
            Assert.Equal(new[] { "collection" }, plugin.GetScheduledTaskNames());

            var source = plugin.GetConnectedSource(Source("<dbtype>SqlServer</dbtype><server>db1</server>"));
            bool complete;
            // Running a task other than collection and popping zero items both throw
            // ArgumentException. A null sink throws ArgumentNullException even with a valid count.
            Assert.Throws<ArgumentException>(() => source.RunScheduledTask("inventory", null, out complete));
            Assert.Throws<ArgumentException>(() => source.PopOutgoingItems(0, new NullSink(), out complete));
            Assert.Throws<ArgumentNullException>(() => source.PopOutgoingItems(10, null, out complete));
        }

        /// <summary>
        /// A sink that ignores pushes, for calls that must fail before anything is pushed.
        /// </summary>
        private class NullSink : IPayloadSink
        {
            public void PushItems(System.Collections.Generic.IList<UploadClient.IUploadItem> contents, Func<System.Collections.Generic.IList<UploadClient.IUploadItem>, UploadClient.IUploadContainer> containerFactory) { }
            public void Dispose() { }
        }

        /// <summary>
        /// Keeps the last list passed to PushItems so the test can inspect what was pushed.
        /// </summary>
        private class CapturingSink : IPayloadSink
        {
            public System.Collections.Generic.IList<UploadClient.IUploadItem> Pushed;
            public void PushItems(System.Collections.Generic.IList<UploadClient.IUploadItem> contents, Func<System.Collections.Generic.IList<UploadClient.IUploadItem>, UploadClient.IUploadContainer> containerFactory) { Pushed = contents; }
            public void Dispose() { }
        }

        [Fact]
        public void PushedRecordsCarryTheirSubscriptionsRootObject()
        {
            var source = new UploadPlugin().GetConnectedSource(Source("<dbtype>SqlServer</dbtype><server>db1</server>"));
            Guid subscription = Guid.NewGuid(), rootObject = Guid.NewGuid();
            // Only RootSubscription is set on the record. Its subscription Guid and root object
            // Guid are what the assertions look for.
            var record = new DataLayer.OutgoingQueueManager.OutgoingRecord
            {
                RootSubscription = new DataLayer.Dto.RootSubscriptionEntry(1, subscription, "project", rootObject, true, true, true, true, 1, UploadClient.UtcDateTime.Now, null)
            };
            var sink = new CapturingSink();

            // PushToSink is private and takes the record array and the sink. Through Invoke, any
            // exception it throws arrives wrapped in TargetInvocationException.
            source.GetType().GetMethod("PushToSink", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(source, new object[] { new[] { record }, sink });

            var pushed = Assert.IsType<UploadClient.SubscriptionRecords>(Assert.Single(sink.Pushed));
            // The root object Guid is written in the D format (hyphens, no braces). The
            // subscription id uses Guid.ToString's default, which is the same format.
            Assert.Equal(rootObject.ToString("D"), pushed.RootObjectGuid);
            Assert.Equal(subscription.ToString(), pushed.SubscriptionId);
        }

        /// <summary>
        /// Hands a plain SQLite connection to the processor with no transaction. BeginTransaction
        /// throws, so the path under test passes only if it never opens one.
        /// </summary>
        private class SqliteScopedConnection : IScopedConnection
        {
            public System.Data.Common.DbConnection DbConnection { get; set; }
            public System.Data.Common.DbTransaction Transaction { get { return null; } }
            public IScopedTransaction BeginTransaction() { throw new NotSupportedException(); }
        }

        [Fact]
        public void DeletedOdsClassIsRemovedFromTheCurrentHierarchy()
        {
            using (var database = new SqliteConnection("Data Source=:memory:"))
            {
                database.Open();
                var classGuid = Guid.NewGuid();
                using (var cmd = database.CreateCommand())
                {
                    // The untyped hierarchy table gets one row for the class Guid, with
                    // distribution record id 7. The trailing select gives a one-character result
                    // that GetEventOrigin turns into the origin for the queue entry.
                    cmd.CommandText = "create table rev_curr_hierarchy (o_objguid, o_parentguid, o_distrrecid, o_hierarchytype);" +
                                      "insert into rev_curr_hierarchy values (@objguid, @parentguid, 7, 1); select 'D';";
                    cmd.Parameters.Add(new SqliteParameter("@objguid", System.Data.DbType.Guid) { Value = classGuid });
                    cmd.Parameters.Add(new SqliteParameter("@parentguid", System.Data.DbType.Guid) { Value = Guid.Empty });
                    UploadClient.RevisionRecordOrigin origin;
                    using (var reader = cmd.ExecuteReader())
                    {
                        reader.Read();
                        origin = reader.GetEventOrigin(0);
                    }
                    // The queue entry and the record entry share id 7, and the record's object
                    // Guid is the seeded class Guid, so the processor's event matches the seeded
                    // row.
                    var task = new DistributionTask(
                        new DistributionQueueDaoEntry(1, DistributionQueueTaskType.TriggerCaptureProcessing, 7, origin, 2, UploadClient.UtcDateTime.Now, 1, null, 0),
                        new DistributionRecordEntry(7, classGuid, 1, null, null));
                    // Hooks table ODS_CLASS, keyed by CLASSID, to a factory that builds an
                    // OdsClassEventProcessor.
                    var entry = new HookedTableEntry(new HookedTable("ODS_CLASS", new[] { "CLASSID" }, false), "ProjectWise.OdsClass",
                        (tabInfo, api) => new OdsClassEventProcessor(tabInfo, api));

                    // The data layer is built for SqlServer while the connection is SQLite, so the
                    // test passes only if the SQL issued for this event also runs on SQLite.
                    entry.CreatePhaseTwoProcessor(new DefaultDmsDataLayer(DatabaseType.SqlServer))
                        .ProcessTriggerCapture(new SqliteScopedConnection { DbConnection = database }, task, Guid.NewGuid(), null);

                    cmd.Parameters.Clear();
                    cmd.CommandText = "select count(*) from rev_curr_hierarchy";
                    // SQLite returns count(*) as a long, hence 0L, and zero rows means the seeded
                    // row was deleted.
                    Assert.Equal(0L, cmd.ExecuteScalar());
                }
            }
        }
    }
}
