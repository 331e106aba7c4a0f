using System;
using System.Reflection;
using System.Xml;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Xunit;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.Tests
{
    public class UploadPluginTests
    {
        private static XmlElement Source(string inner)
        {
            var doc = new XmlDocument();
            doc.LoadXml("<pluginConfiguration>" + inner + "</pluginConfiguration>");
            return doc.DocumentElement;
        }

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

            Assert.Equal("Data Source=db1;Initial Catalog=dms;User ID=pw;Password=s3cret;", Field(source, "m_connectionStringDms"));
            Assert.Equal(true, Field(source, "m_processDmsAuditTrail"));
            Assert.Equal("Data Source=db2;Initial Catalog=tms;User ID=tr;Password=t0p;", Field(source, "m_connectionStringTms"));
            Assert.Equal(1016, source.BentleyProductId);
        }

        [Fact]
        public void OracleSourceHasNoCatalogAndNoTransmittalsWithoutItsServer()
        {
            var source = new UploadPlugin().GetConnectedSource(Source(
                "<dbtype>Oracle</dbtype><server>ora1</server><user>pw</user><password>s3cret</password><catalog>ignored</catalog>"));

            Assert.Equal("Data Source=ora1;User ID=pw;Password=s3cret;", Field(source, "m_connectionStringDms"));
            Assert.Equal(false, Field(source, "m_processDmsAuditTrail"));
            Assert.Null(Field(source, "m_connectionStringTms"));
        }

        [Fact]
        public void MissingSourceOrDatabaseTypeIsRefused()
        {
            Assert.Throws<ArgumentNullException>(() => new UploadPlugin().GetConnectedSource(null));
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
            Assert.Throws<ArgumentException>(() => source.RunScheduledTask("inventory", null, out complete));
            Assert.Throws<ArgumentException>(() => source.PopOutgoingItems(0, new NullSink(), out complete));
            Assert.Throws<ArgumentNullException>(() => source.PopOutgoingItems(10, null, out complete));
        }

        private class NullSink : IPayloadSink
        {
            public void PushItems(System.Collections.Generic.IList<UploadClient.IUploadItem> contents, Func<System.Collections.Generic.IList<UploadClient.IUploadItem>, UploadClient.IUploadContainer> containerFactory) { }
            public void Dispose() { }
        }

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
            var record = new DataLayer.OutgoingQueueManager.OutgoingRecord
            {
                RootSubscription = new DataLayer.Dto.RootSubscriptionEntry(1, subscription, "project", rootObject, true, true, true, true, 1, UploadClient.UtcDateTime.Now, null)
            };
            var sink = new CapturingSink();

            source.GetType().GetMethod("PushToSink", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(source, new object[] { new[] { record }, sink });

            var pushed = Assert.IsType<UploadClient.SubscriptionRecords>(Assert.Single(sink.Pushed));
            Assert.Equal(rootObject.ToString("D"), pushed.RootObjectGuid);
            Assert.Equal(subscription.ToString(), pushed.SubscriptionId);
        }
    }
}
