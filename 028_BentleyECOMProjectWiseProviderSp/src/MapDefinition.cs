using System;
using System.Xml;
using System.IO;
using System.Collections;

using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider.Instances;
using Bentley.ECOM.ProjectWiseProvider.Extended.FileSystemResource;
using Bentley.ECOM.ProjectWiseProvider.Extended.Query;
using Bentley.ECOM.ProjectWiseProvider.Extended.Operations;
using Bentley.ECOM.ProjectWiseProvider.Extended.Metadata;
using Bentley.ECOM.ProjectWiseProvider.Extended.Services;


namespace Bentley.ECOM.ProjectWiseProvider.Spatial
{
    /// <summary>
    /// Container class of a geometry of an instance.
    /// </summary>
    /// <seealso cref="Bentley.ECOM.ProjectWiseProvider.Spatial.MapDefinition" />
    public class GeometryElement
    {        
        ///////////////////////////////////////////////////////////////////////////
        // C O N S T  M E M B E R S
        public const string s_geometryTitle = "title";    //!< Title attribute name
        public const string s_geometryType =  "type";     //!< Geometry type of the instance
        public const string s_instanceID = "instid";      //!< Instance ID
        public const string s_selectable = "sel";         //!< Whether selectable or not
        public const string s_saveGeomAsMetadata = "sg";  //!< Whether save geometry of a document as metadata or not

        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  V A R I A B L E S
        private string m_base64Geometry;    //!< Base64 encoded geometry
        private string m_geometryTitle;     //!< Title
        private string m_geometryType;      //!< Geometry type
        private string m_instanceID;
        private System.Collections.Specialized.StringDictionary m_metadata = new System.Collections.Specialized.StringDictionary();
        
        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  F U N C T I O N S
        public GeometryElement ()
        {
            this.Geometry = "";
            this.Title = "";
            this.Type = "";
        }

        public void AddMetadata(string key, string value)
        {
            m_metadata.Add(key, value);
        }

        //---------------------------------------------
        // Properties
        public string Geometry
        {
            get { return m_base64Geometry; }
            set { m_base64Geometry = value; }
        }       

        public string Title
        {
            get { return m_geometryTitle; }
            set { m_geometryTitle = value; }
        }

        public string Type
        {
            get { return m_geometryType; }
            set { m_geometryType = value; }
        }
  
        public string InstanceID
        {
            get { return m_instanceID; }
            set { m_instanceID = value; }
        }

        public XmlElement ToXMLElement(XmlDocument xmlDocument, string nodeName)
        {
            XmlElement elementNode = xmlDocument.CreateElement(nodeName);
            elementNode.SetAttribute(s_geometryTitle, Title);
            elementNode.SetAttribute(s_geometryType, Type);
            elementNode.SetAttribute(s_instanceID, InstanceID);
            elementNode.InnerText = Geometry;
            
            foreach (System.Collections.DictionaryEntry de in m_metadata)
            {
                elementNode.SetAttribute(de.Key as string, de.Value as string);
            }

            return elementNode;
        }
    }

    /// <summary>
    /// Container class of a geometry of a document.
    /// </summary>    
    public class DocumentElement : GeometryElement
    {
        public const string s_documentTypeName = "document";

        public DocumentElement()
        {
            this.Type = s_documentTypeName;
        }
    }

    /// <summary>
    /// Container class of a geometry of a folder.
    /// </summary>
    public class FolderElement : GeometryElement
    {
        public const string s_folderTypeName = "folder";

        public FolderElement()
        {
            this.Type = s_folderTypeName;
        }
    }

    /// <summary>
    /// Container class of a geometry of a sub-folder.
    /// </summary> 
    public class SubFolderElement : GeometryElement
    {
        public const string s_subfolderTypeName = "subfolder";

        public SubFolderElement()
        {
            this.Type = s_subfolderTypeName;
        }
    }

    /// <summary>
    /// Utility class to handle a map layer definition.
    /// </summary>
    public class MapLayer
    {
        /// <summary>
        /// DGN publisher query string
        /// </summary>
        public const string PUBLISHER_QUERY_STRING = "FMT=DPR&IIP=1&PWMapDef=1";

        private string m_dprGuid;       //!< DPR guid        
        private string m_dgnGuid;
        private string m_dgnFileExt;
        private string m_url;           //!< URL to get additional information from data providers

        private XmlNode m_node; //!< Current MapDefinition node
        private XmlDocument m_doc;

        public MapLayer(XmlDocument mapDef, XmlNode mapNode, string version)
        {
            m_doc = mapDef;
            m_node = mapNode;
            
            if (version == MapDefinition.s_previousMapDefVersion)
            {
                Initialize85(mapNode);
            }
            else
            {
                Initialize(mapNode);
            }
        }

        public void InjectInstanceID(string instanceID)
        {
            XmlAttribute att = m_doc.CreateAttribute(MapDefinition.s_instID);
            att.Value = instanceID;
            m_node.Attributes.Append(att);
        }

        public void InjectDprFileURL(string url)
        {
            XmlAttribute att = m_doc.CreateAttribute(MapDefinition.s_URL);
            att.Value = url;
            m_node.Attributes.Append(att);
        }

        public void InjectDGNGuid(string DGNGuidValue)
        {
            XmlAttribute att = m_doc.CreateAttribute(MapDefinition.s_dgnGuidAttr);
            att.Value = DGNGuidValue;
            m_node.Attributes.Append(att);
        }

        public void InjectDGNFileExt(string DGNFileExtValue)
        {
            XmlAttribute att = m_doc.CreateAttribute(MapDefinition.s_dgnFileExtAttr);
            att.Value = DGNFileExtValue;
            m_node.Attributes.Append(att);
        }

        public bool IsDPRLayer
        {
            get { return (null != this.DPRGuid); }
        }

        public bool IsPublisherLayer
        {
            get { return ((this.DPRGuid == null) && (null != this.DGNGuid)); }
        }

        public string DPRGuid
        {
            get 
            {
                if (m_dprGuid != null && m_dprGuid.Length > 0)
                {
                    return m_dprGuid;
                }
                else
                {
                    return null;
                }
            }
            set { m_dprGuid = value; }
        }
        
        public string DGNGuid
        {
            get 
            {
                if (m_dgnGuid != null && m_dgnGuid.Length > 0)
                {
                    return m_dgnGuid;
                }
                else
                {
                    return null;
                }
            }
            set 
            { 
                m_dgnGuid = value;
            }
        }

        public string DGNFileExt
        {
            get 
            {
                if (m_dgnFileExt != null && m_dgnFileExt.Length > 0)
                {
                    return m_dgnFileExt;
                }
                else
                {
                    return null;
                }
            }
            set
            {
                m_dgnFileExt = value;
            }
        }

        public string URL
        {
            get 
            {
                if (m_url != null && m_url.Length > 0)
                {
                    return m_url;
                }
                else
                {
                    return null;
                }
            }
            set { m_url = value; }
        }

        ///////////////////////////////////////////////////////
        // Private members
        private void Initialize(XmlNode mapNode)
        {
            foreach (XmlAttribute att in mapNode.Attributes)
            {                
                string attName = att.Name.ToUpper();
                if (attName.CompareTo(MapDefinition.s_dprGuidAttr) == 0)
                {
                    this.DPRGuid = att.Value;
                }
                else if (attName.CompareTo(MapDefinition.s_dgnGuidAttr) == 0)
                {
                    this.DGNGuid = att.Value;
                }
                else if (attName.CompareTo(MapDefinition.s_dgnFileExtAttr) == 0)
                {
                    this.DGNFileExt = att.Value;
                }
                else if (attName.CompareTo(MapDefinition.s_URL) == 0)
                {
                    this.URL = att.Value;
                }
            }
        }

        private void Initialize85(XmlNode mapNode)
        {
            string tmpUrl = "";
            foreach (XmlAttribute att in mapNode.Attributes)
            {                
                string attName = att.Name.ToUpper();
                if (attName.CompareTo(MapDefinition.s_URL) == 0)
                {
                    tmpUrl = att.Value;
                    break;
                }
            }

            if (tmpUrl.Length > 0 && tmpUrl.IndexOf(MapDefinition.s_docGuidToken) == 0)
            {
                string dgnFileGuid = tmpUrl.Substring(MapDefinition.s_docGuidToken.Length);
                this.DGNFileExt = System.IO.Path.GetExtension(dgnFileGuid);
                this.DGNGuid = System.IO.Path.GetFileNameWithoutExtension(dgnFileGuid);
                if (this.DGNGuid != null)
                {
                    InjectDGNGuid(this.DGNGuid);
                    if (this.DGNFileExt != null)
                    {
                        InjectDGNFileExt(this.DGNFileExt);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Map definition
    /// </summary>
    public class MapDefinition
    {
        ///////////////////////////////////////////////////////////////////////////
        // C O N S T  M E M B E R S
        public const string s_dprGuidAttr = "DPRGUID";    //!< DPR guid attribute
        public const string s_dgnGuidAttr = "DGNGUID";
        public const string s_dgnFileExtAttr = "DGNFILEEXT";
        public const string s_URL = "URL";                //!< URL attribute
        public const string s_GUID = "GUID";              //!< GUID attribute

        public const string s_instID = "instid";          //!< Instance ID

        public const string s_versionAttr = "version";    //!< Version attribute
        public const string s_mapIDAttr = "ID";           //!< Map ID attribute
        public const string s_mapNode = "MapDefinition/Maps/Map";
        public const string s_mapDefNode = "MapDefinition";
        public const string s_mapsNode = "Maps";
        public const string s_coordSysNode = "CoordSys";
        public const string s_currMapDefVersion = "08.11"; //!< Newly supported document versioning map def version 
        public const string s_previousMapDefVersion = "08.05"; //!< Previous map def version that DGN publisher would set
        public const string s_docGuidToken = "pwdocguid://";
        public const string s_geometriesNode = "Geometries";     //!< Geometries node
        public const string s_geometryNode = "Geometry";         //!< Geometry definition node

        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  V A R I A B L E S
        private System.Collections.ArrayList m_layers;      //!< Map layer definition list
        private Symbologies m_symbologies;
        private int m_publisherLayerCount;
        private int m_mapID;
        private XmlDocument m_mapDef;
        private string m_mapDefVersion;
        private Guid   m_coordSysGuid;

        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  F U N C T I O N S
        public MapDefinition()
        {
            m_layers = new System.Collections.ArrayList(15);
            m_symbologies = new Symbologies(null);
            m_publisherLayerCount = 0;
            m_mapID = 0;
            CreateEmpty();
        }

        public void Load(Bentley.ECSystem.Repository.RepositoryConnection connection, string folderID)
        {
            string mapDefFile = GetMapDefinitionFile(connection, folderID);
            if (mapDefFile.Length > 0)
            {
                if (m_mapDef == null)
                {
                    m_mapDef = new XmlDocument();
                }
                m_mapDef.Load(mapDefFile);

                InjectMapIDAttribute();
                LoadVersion();
                LoadLayers();
                LoadCoordinateSystem();
            }
        }

        public MapLayer GetLayer(int layerIndex)
        {
            if (layerIndex >= 0 && layerIndex < m_layers.Count)
            {
                return m_layers[layerIndex] as MapLayer;
            }
            else
            {
                return null;
            }
        }

        public bool CreateEmpty() 
        {
            bool val = true;
            try
            {
                if (m_mapDef == null)
                {
                    m_mapDef = new XmlDocument();
                }
                m_mapDef.RemoveAll();

                //Create the nodes
                XmlElement mapDefNode = m_mapDef.CreateElement(s_mapDefNode);
                XmlElement mapsNode = m_mapDef.CreateElement(s_mapsNode);
                XmlElement coordSysNode = m_mapDef.CreateElement(s_coordSysNode);
                //Set attributes
                mapDefNode.SetAttribute(s_versionAttr, s_currMapDefVersion);
                mapDefNode.SetAttribute(s_mapIDAttr, m_mapID.ToString());
                coordSysNode.SetAttribute(s_GUID, new Guid().ToString());

                //Add nodes
                mapDefNode.AppendChild(mapsNode);
                mapDefNode.AppendChild(coordSysNode);
                m_mapDef.AppendChild(mapDefNode);
            }
            catch
            {
                val = false;
            }
            return val;
        }

        public void AddSymbologies(XmlNode spatialSymbologyNode)
        {
            m_symbologies.Load(spatialSymbologyNode);
            XmlElement symElement = m_symbologies.ToXMLElement(Document);
            XmlNode mapDefNode = Document.SelectSingleNode(MapDefinition.s_mapDefNode);
            if (symElement != null && mapDefNode != null)
            {
                mapDefNode.AppendChild(symElement);
            }
        }

        public int LayerCount
        {
            get { return m_layers.Count; }
        }

        public int PublisherLayerCount
        {
            get { return m_publisherLayerCount; }
            set { m_publisherLayerCount = value; }
        }

        public string Version
        {
            get { return m_mapDefVersion; }
            set { m_mapDefVersion = value; }
        }

        public XmlDocument Document
        {
            get { return m_mapDef; }
        }

        public Guid CoordinateSystem
        {
            get { return m_coordSysGuid; }
            set { m_coordSysGuid = value; }
        }

        public bool IsBasicSpatialMap
        {
            get { return (m_mapID > 0); }
        }
     
        ///////////////////////////////////////////////////////
        // Private members
        private string GetMapDefinitionFile(Bentley.ECSystem.Repository.RepositoryConnection connection, string folderID)
        {
            string mapPath = "";

            string containerTarget = "1";
            if (PWSpatialConstants.UNDEFINED_FOLDER_ID != folderID)
            {
                containerTarget = folderID;
            }
             
            Bentley.EC.Persistence.PersistenceService persistenceService = Bentley.EC.Persistence.PersistenceServiceFactory.GetService();
            object schemaContext = persistenceService.GetSchemaContext(connection);    
  
            IECSchema dmsSchema = ECObjects.ECObjects.LocateSchema(PWBentleyDMSConstants.BENTLEY_DMS_SCHEMA, PWBentleyDMSConstants.BENTLEY_DMS_SCHEMA_MAJOR_VERSION,
                                                                   0, Bentley.ECObjects.Schema.SchemaMatchType.LatestReadCompatible, 
                                                                   null, schemaContext);
            Bentley.EC.Persistence.Query.ECQuery query = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(dmsSchema, 
                                                                                                              PWSpatialConstants.CLASS_MAPDEFINITION);
            ECQueryHelper.WhereRelatedExpressions(query.WhereClause, dmsSchema, PWSpatialConstants.RELCLASS_FOLDERBACKGROUND, 
                                                  RelatedInstanceDirection.SourceToTarget,
                                                  PWBentleyDMSConstants.CLASS_DMSFOLDER,  
                                                  new Bentley.EC.Persistence.Query.WhereCriterion[]{ new Bentley.EC.Persistence.Query.ECInstanceIdExpression(containerTarget) });

            using (Bentley.ECSystem.PageableContainer<Bentley.ECObjects.Instance.IECInstance> results = persistenceService.ExecuteQuery(connection, query, -1, 
                                                                                                                                         Bentley.EC.Persistence.LoadModifiers.ExtendedPropertyValues))
            {
                if (results != null && results.Count > 0)
                {
                    //Fetch the Map ID
                    Bentley.ECObjects.Instance.IECInstance ecInst = results.GetElement(0);
                    if (ecInst.ExtendedData.ContainsKey(s_mapIDAttr))
                    {
                        m_mapID = (int)ecInst.ExtendedData[s_mapIDAttr];
                    }
                    
                    //Retrieve the map def file
                    mapPath = Bentley.EC.Persistence.FileSystemResource.FileOperationHelper.Retrieve(connection, ecInst);
                }
            }

            return mapPath;
        }

        private void InjectMapIDAttribute()
        {
            XmlNodeList mapDefNodes = m_mapDef.SelectNodes(s_mapDefNode);
            if (mapDefNodes.Count > 0)
            {
                XmlAttribute att = m_mapDef.CreateAttribute(s_mapIDAttr);
                att.Value = m_mapID.ToString();
                mapDefNodes[0].Attributes.Append(att);
            }
        }

        private void LoadVersion()
        {
            Version = s_previousMapDefVersion;
            XmlNodeList mapDefNodes = m_mapDef.SelectNodes(s_mapDefNode);
            if (mapDefNodes.Count > 0)
            {
                XmlAttribute versionAttr = mapDefNodes[0].Attributes[s_versionAttr];
                if (versionAttr != null)
                {
                    Version = versionAttr.Value;
                }
            }
        }

        private void LoadLayers()
        {
            int layerCount = 0;
            XmlNodeList mapNodes = m_mapDef.SelectNodes(s_mapNode);
            foreach (XmlNode mapNode in mapNodes)
            {
                MapLayer layer = new MapLayer(m_mapDef, mapNode, Version);
                if (IsBasicSpatialMap && layer.IsPublisherLayer)
                {
                    PublisherLayerCount++;
                }
                m_layers.Insert(layerCount++, layer);
            }
        }

        private void LoadCoordinateSystem()
        {
            String xPath = string.Format("{0}/{1}", s_mapDefNode, s_coordSysNode);
            XmlNodeList coordSysNodes = m_mapDef.SelectNodes(xPath);
            if (coordSysNodes.Count > 0)
            {
                XmlAttribute coordSysGuidAttr = coordSysNodes[0].Attributes[s_GUID];
                if (coordSysGuidAttr != null)
                {
                    m_coordSysGuid = new Guid(coordSysGuidAttr.Value);
                }
            }
        }

        public bool AddInstanceGeometries(System.Collections.Hashtable instanceGeometries)
        {
            XmlElement geomsEle = m_mapDef.CreateElement(MapDefinition.s_geometriesNode);
            XmlNode mapDefNode = m_mapDef.SelectSingleNode(MapDefinition.s_mapDefNode);
            mapDefNode.AppendChild(geomsEle);

            foreach (DictionaryEntry de in instanceGeometries)
            {
                GeometryElement geom = de.Value as GeometryElement;
                XmlElement geomEle = geom.ToXMLElement(m_mapDef, s_geometryNode);
                geomsEle.AppendChild(geomEle);
            }

            return true;
        }
    }
}
