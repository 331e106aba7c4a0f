using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;

namespace ObbeRix
{
    /// <summary>
    /// Stand-in for the DMS server's database, where the DM tables live (the native fragment reached
    /// it through aaApi SQL, whose statements are lost). It keeps the tables in the data source, in
    /// the file .designmaps.xml under DMS_DATASOURCE: read at the first use in a process, written on
    /// every change. One set shared by every DMDatabase of the process; without a data source the
    /// tables stay in memory.
    /// </summary>
    internal class DMTables
    {
        static DMTables s_current;
        string m_file;

        /// <summary>The tables of the active data source.</summary>
        internal static DMTables Current
        {
            get
            {
                string root = Environment.GetEnvironmentVariable("DMS_DATASOURCE");
                string file = string.IsNullOrEmpty(root) ? null : Path.Combine(root, ".designmaps.xml");
                if (null == s_current || s_current.m_file != file)
                    s_current = Load(file);
                return s_current;
            }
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
            if (null == file || !File.Exists(file)) return tables;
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

        /// <summary>Writes every table to the data source's file (after each change).</summary>
        internal void Save()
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
            if (File.Exists(m_file)) File.Delete(m_file);
            File.Move(m_file + ".new", m_file);
        }

        internal static string Now()
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
