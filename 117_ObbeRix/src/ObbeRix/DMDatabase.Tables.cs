using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;

namespace ObbeRix
{
    /// <summary>
    /// Stand-in for the DMS server's database, where the DM tables live (the native fragment reached
    /// it through aaApi SQL, whose statements are lost). It keeps the tables in the data source, in
    /// the file .designmaps.xml under DMS_DATASOURCE, which every program that works on the data
    /// source shares: a change (Change) reads the tables as stored, under the data source's lock, and
    /// writes them when it ends; a read takes them as last read, read again once another program has
    /// written them. One set shared by every DMDatabase of the process; without a data source the
    /// tables stay in memory.
    /// </summary>
    internal class DMTables
    {
        static DMTables s_current;
        static readonly object s_lock = new object();
        static int s_changes;
        static FileStream s_lockFile;
        string m_file;
        string m_stamp;

        /// <summary>The tables of the active data source.</summary>
        internal static DMTables Current
        {
            get
            {
                string root = Environment.GetEnvironmentVariable("DMS_DATASOURCE");
                string file = string.IsNullOrEmpty(root) ? null : Path.Combine(root, ".designmaps.xml");
                lock (s_lock)
                {
                    if (null == s_current || s_current.m_file != file || (0 == s_changes && Stamp(file) != s_current.m_stamp))
                        s_current = Load(file);
                    return s_current;
                }
            }
        }

        /// <summary>
        /// Starts a change of the tables, as a statement on the server: until it ends (Dispose), no other
        /// thread or program changes them, and it works on them as the data source holds them now. A
        /// change within a change is part of it; the outermost one writes the tables when it ends.
        /// </summary>
        internal static IDisposable Change()
        {
            Monitor.Enter(s_lock);
            ChangeEnd end = new ChangeEnd();
            if (0 == s_changes++ && null != Current.m_file)
            {
                try
                {
                    s_lockFile = new FileStream(s_current.m_file + ".lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
                    for (bool locked = false; !locked; )
                    {
                        try
                        {
                            s_lockFile.Lock(0, 1);
                            locked = true;
                        }
                        catch (IOException)
                        {
                            Thread.Sleep(10);
                        }
                    }
                    s_current = Load(s_current.m_file);
                }
                catch
                {
                    end.Release();
                    throw;
                }
            }
            return end;
        }

        sealed class ChangeEnd : IDisposable
        {
            bool m_ended;

            public void Dispose()
            {
                if (m_ended) return;
                try
                {
                    if (1 == s_changes) s_current.Save();
                }
                finally
                {
                    Release();
                }
            }

            /// <summary>Ends the change: the outermost one gives the data source's lock back.</summary>
            internal void Release()
            {
                m_ended = true;
                if (0 == --s_changes && null != s_lockFile)
                {
                    s_lockFile.Dispose();
                    s_lockFile = null;
                }
                Monitor.Exit(s_lock);
            }
        }

        /// <summary>When and how big the file was last written ("" while there is none).</summary>
        static string Stamp(string file)
        {
            if (null == file || !File.Exists(file)) return "";
            FileInfo info = new FileInfo(file);
            return info.LastWriteTimeUtc.Ticks + "/" + info.Length;
        }

        internal readonly List<DesignMapItem> DesignMaps = new List<DesignMapItem>();
        internal readonly List<DesignMapLinkItem> MapLinks = new List<DesignMapLinkItem>();
        internal readonly List<DesignMapNodeItem> MapNodes = new List<DesignMapNodeItem>();
        internal readonly List<DesignNodeItem> Nodes = new List<DesignNodeItem>();
        internal readonly List<NodeRevisionItem> Revisions = new List<NodeRevisionItem>();
        internal readonly List<NodeStatusItem> NodeStatuses = new List<NodeStatusItem>();
        internal readonly List<NodeTypeItem> NodeTypes = new List<NodeTypeItem>();
        internal readonly List<NodeDefaultParamItem> NodeDefaultParams = new List<NodeDefaultParamItem>();
        internal readonly List<NodeParameterItem> NodeParameters = new List<NodeParameterItem>();
        internal readonly List<LinkTypeItem> LinkTypes = new List<LinkTypeItem>();
        internal readonly List<LinkTypeAttributeItem> LinkTypeAttributes = new List<LinkTypeAttributeItem>();
        internal readonly List<DefaulLinkTypeItem> DefaultLinkTypes = new List<DefaulLinkTypeItem>();
        internal readonly List<LegacyObjectTypeItem> LegacyObjectTypes = new List<LegacyObjectTypeItem>();
        internal readonly List<KeywordActionItem> KeywordActions = new List<KeywordActionItem>();
        internal readonly List<LegacyObjectItem> LegacyObjects = new List<LegacyObjectItem>();
        internal readonly List<LinkHistoryItem> LinkHistory = new List<LinkHistoryItem>();
        internal readonly List<ContainerTreeNodeItem> Containers = new List<ContainerTreeNodeItem>();
        internal readonly List<NamingSchemeItem> NamingSchemes = new List<NamingSchemeItem>();
        internal readonly List<DMAccessItem> Access = new List<DMAccessItem>();

        int m_lastId;

        /// <summary>New ids: one sequence for all tables, as the server's sequence gives them.</summary>
        internal int NextId()
        {
            return ++m_lastId;
        }

        static IEnumerable<FieldInfo> TableFields()
        {
            return typeof(DMTables).GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                .Where(f => f.FieldType.IsGenericType && f.FieldType.GetGenericTypeDefinition() == typeof(List<>));
        }

        static readonly Dictionary<Type, XmlSerializer> s_serializers = new Dictionary<Type, XmlSerializer>();

        /// <summary>The serializer of a table; an access entry's object guid (a boxed Guid) is kept apart, in AccessGuids.</summary>
        static XmlSerializer Serializer(Type tableType)
        {
            XmlSerializer serializer;
            if (!s_serializers.TryGetValue(tableType, out serializer))
            {
                XmlAttributeOverrides overrides = new XmlAttributeOverrides();
                XmlAttributes guid = new XmlAttributes();
                guid.XmlIgnore = true;
                overrides.Add(typeof(DMAccessItem), "ObjectGuid", guid);
                s_serializers[tableType] = serializer = new XmlSerializer(tableType, overrides);
            }
            return serializer;
        }

        static DMTables Load(string file)
        {
            DMTables tables = new DMTables();
            tables.m_file = file;
            tables.m_stamp = Stamp(file);
            if ("" == tables.m_stamp) return tables;
            XmlDocument doc = new XmlDocument();
            doc.Load(file);
            tables.m_lastId = int.Parse(doc.DocumentElement.GetAttribute("lastId"));
            foreach (FieldInfo field in TableFields())
            {
                XmlNode table = doc.DocumentElement.SelectSingleNode(field.Name);
                if (null == table || null == table.FirstChild) continue;
                using (XmlReader reader = new XmlNodeReader(table.FirstChild))
                    foreach (object row in (System.Collections.IEnumerable)Serializer(field.FieldType).Deserialize(reader))
                        ((System.Collections.IList)field.GetValue(tables)).Add(row);
            }
            XmlNodeList guids = doc.DocumentElement.SelectNodes("AccessGuids/Guid");
            for (int i = 0; i < guids.Count && i < tables.Access.Count; i++)
                if ("" != guids[i].InnerText) tables.Access[i].ObjectGuid = new Guid(guids[i].InnerText);
            return tables;
        }

        /// <summary>Writes every table to the data source's file (at the end of each change), replacing it at once.</summary>
        void Save()
        {
            if (null == m_file) return;
            using (XmlWriter writer = XmlWriter.Create(m_file + ".new", new XmlWriterSettings { Indent = true }))
            {
                writer.WriteStartElement("DMTables");
                writer.WriteAttributeString("lastId", m_lastId.ToString());
                foreach (FieldInfo field in TableFields())
                {
                    writer.WriteStartElement(field.Name);
                    Serializer(field.FieldType).Serialize(writer, field.GetValue(this));
                    writer.WriteEndElement();
                }
                writer.WriteStartElement("AccessGuids");
                foreach (DMAccessItem item in Access)
                    writer.WriteElementString("Guid", null == item.ObjectGuid ? "" : item.ObjectGuid.ToString());
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
            if (File.Exists(m_file))
                File.Replace(m_file + ".new", m_file, null);
            else
                File.Move(m_file + ".new", m_file);
            m_stamp = Stamp(m_file);
        }

        internal static string Now()
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
