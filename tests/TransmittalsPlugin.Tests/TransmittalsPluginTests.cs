/*
 * Tests GetConnectedSource, which turns a pluginConfiguration XML element into a connected source.
 * Private fields are read by reflection to check the connection string, data source and database
 * type it derives. Other tests check how the source handles scheduled task names and null
 * arguments, and how users of a project are counted.
 */
using System;
using System.Reflection;
using System.Xml;
using Xunit;

namespace TransmittalsPlugin.Tests
{
    public class TransmittalsPluginTests
    {
        /// <summary>
        /// Wraps the given elements in a pluginConfiguration root and returns that root element.
        /// </summary>
        private static XmlElement Source(string inner)
        {
            var doc = new XmlDocument();
            doc.LoadXml("<pluginConfiguration>" + inner + "</pluginConfiguration>");
            return doc.DocumentElement;
        }

        /// <summary>
        /// Reads a private instance field by name. An unknown name makes GetField return null, so
        /// the call fails there.
        /// </summary>
        private static object Field(object source, string name)
        {
            return source.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(source);
        }

        [Fact]
        public void SourceXmlGivesTheConnectionAndDatasource()
        {
            var source = new TransmittalsPlugin().GetConnectedSource(Source(
                "<dbtype>SqlServer</dbtype><server>db1</server><user>pw</user><password>s3cret</password><catalog>dms</catalog>" +
                "<bcuser>svc</bcuser><bcpassword>x</bcpassword><datasource>host:dms</datasource>"));

            // The SqlServer string takes server, catalog, user and password; bcuser and bcpassword
            // do not appear in it.
            Assert.Equal("Data Source=db1;Initial Catalog=dms;User ID=pw;Password=s3cret;", Field(source, "m_connectionString"));
            Assert.Equal("host:dms", Field(source, "m_datasource"));
            Assert.Equal("SqlServer", Field(source, "m_dbType").ToString());
        }

        [Fact]
        public void OracleAndUnknownDatabaseTypes()
        {
            var oracle = new TransmittalsPlugin().GetConnectedSource(Source("<dbtype>Oracle</dbtype><server>ora1</server><user>pw</user><password>s</password>"));
            // Without a catalog element, the Oracle string has no Initial Catalog part.
            Assert.Equal("Data Source=ora1;User ID=pw;Password=s;", Field(oracle, "m_connectionString"));

            var unknown = new TransmittalsPlugin().GetConnectedSource(Source("<dbtype>Sybase</dbtype>"));
            // An unrecognized dbtype gives the database type None.
            Assert.Equal("None", Field(unknown, "m_dbType").ToString());
        }

        [Fact]
        public void MissingSourceIsRefused()
        {
            Assert.Throws<ArgumentNullException>(() => new TransmittalsPlugin().GetConnectedSource(null));
        }

        [Fact]
        public void CollectionTaskHasNothingToDoAndOtherTasksAreRefused()
        {
            var source = new TransmittalsPlugin().GetConnectedSource(Source("<server>db1</server>"));
            bool complete;

            // "collection" completes at once, while any other task name throws ArgumentException.
            source.RunScheduledTask("collection", null, out complete);
            Assert.True(complete);
            Assert.Throws<ArgumentException>(() => source.RunScheduledTask("inventory", null, out complete));
            Assert.Throws<ArgumentNullException>(() => source.PopOutgoingItems(10, null, out complete));
        }

        [Fact]
        public void UsersOfAProjectAreCounted()
        {
            var users = new ProjectWiseProjectUsers(Guid.NewGuid(), Guid.NewGuid(), new[] { new User(1, "a", "a@x", "Administrator"), new User(2, "b", "b@x", "Custom") });
            Assert.Equal(2, users.GetCount());
            // A null user array counts as zero users.
            Assert.Equal(0, new ProjectWiseProjectUsers(Guid.NewGuid(), Guid.NewGuid(), null).GetCount());
        }
    }
}
