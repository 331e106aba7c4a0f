using System;
using System.Xml;

namespace Bentley.ECOM.ProjectWiseProvider.Spatial
{
    [Serializable]
    public class InvalidRGBException : Exception
    {
        public InvalidRGBException()
        {}
        
        public InvalidRGBException(string message) : base(message)
        {}

        public InvalidRGBException(string message, Exception exception) : base(message, exception)
        {}

        protected InvalidRGBException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc) : base(si, sc)
        {}
        
        public InvalidRGBException(string redVal, string greenVal, string blueVal, string nodeName, string parentNodeName, Exception innerException) :
        base(string.Format("Invalid r=\"{0}\", g=\"{1}\" or b=\"{2}\" values for <{3}><{4}> symbology", 
                           redVal, greenVal, blueVal, parentNodeName, nodeName), 
             innerException)
        {}
    }
    
    [Serializable]
    public class InvalidWeightException : Exception
    {
        public InvalidWeightException()
        {}
        
        public InvalidWeightException(string message) : base(message)
        {}

        public InvalidWeightException(string message, Exception exception) : base(message, exception)
        {}

        protected InvalidWeightException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc) : base(si, sc)
        {}
        
        public InvalidWeightException(string weightVal, string nodeName, string parentNodeName, Exception innerException) :
        base(string.Format("Invalid weight=\"{0}\" value for <{1}><{2}> symbology", weightVal, parentNodeName, nodeName), 
             innerException)
        {}
    }
    
    [Serializable]
    public class InvalidTransparencyException : Exception
    {
        public InvalidTransparencyException()
        {}
        
        public InvalidTransparencyException(string message) : base(message)
        {}

        public InvalidTransparencyException(string message, Exception exception) : base(message, exception)
        {}

        protected InvalidTransparencyException(System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc) : base(si, sc)
        {}
        
        public InvalidTransparencyException(string transparency, string nodeName, string parentNodeName, Exception innerException) :
        base(string.Format("Invalid transparency=\"{0}\" value for <{1}><{2}> symbology", transparency, parentNodeName, nodeName),
             innerException)
        {}
    }
    
    public class Symbology
    {
        ///////////////////////////////////////////////////////////////////////////
        // C O N S T  M E M B E R S
        public const string s_fillNode      = "fill";       //!< Fill node name
        public const string s_outlineNode   = "outline";    //!< Outline node name
        public const string s_nameAttr      = "name";       //!< Name attribute name
        public const string s_redAttr       = "r";          //!< Red component
        public const string s_greenAttr     = "g";          //!< Green component
        public const string s_blueAttr      = "b";          //!< Blue component
        public const string s_rgbAttr       = "rgb";        //!< Color in RGB
        public const string s_transparencyAttr   = "transparency";   //!< Transparency attribute
        public const string s_weightAttr    = "weight";     //!< Weight attribute
        private const byte s_minWeight = 1;
        private const byte s_maxWeight = 15;
        private const byte s_minPercentTransp = 0;
        private const byte s_maxPercentTransp = 100;
        private const byte s_defaultTransparency = 255; //!< Opaque
        private const byte s_defaultWeight = 1;
        private const int s_defaultFillColor = 0x000000;
        private const int s_defaultOutlineColor = 0x000000;
        private const string s_defaultType = "";
        private const string s_defaultName = "";
    
        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  V A R I A B L E S
        private int m_fillColor;        //!< Fill color
        private int m_outlineColor;     //!< Outline color
        private byte m_transparency;    //!< Transparency (0=transparent, 255=opaque)
        private byte m_weight;          //!< Weight or width 1..15
        private string m_type;          //!< Type of settings
        private string m_name;          //!< Name of settings
      
        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  F U N C T I O N S
	    public static int ColorFromRGB(byte red, byte green, byte blue)
	    {
		    int color = (red | (green<<8) | (blue<<16));
		    return color;
	    }

        private static int ColorFromNode(XmlNode node)
        {
            int color = 0;
            byte red=0, green=0, blue=0;
            string sRed=null, sGreen=null, sBlue=null;
            XmlAttribute colorAttr = node.Attributes[s_redAttr];
            if (colorAttr != null)
            {
                sRed = colorAttr.Value;
            }
            colorAttr = node.Attributes[s_greenAttr];
            if (colorAttr != null)
            {
                sGreen = colorAttr.Value;
            }
            colorAttr = node.Attributes[s_blueAttr];
            if (colorAttr != null)
            {
                sBlue = colorAttr.Value;
            }
            
            try
            {
                red   = byte.Parse(sRed);
                green = byte.Parse(sGreen);
                blue  = byte.Parse(sBlue);
            }
            catch(ArgumentNullException e)
            {
                throw new InvalidRGBException(sRed, sGreen, sBlue, node.Name, node.ParentNode.Name, e);
            }
            catch(FormatException e)
            {
                throw new InvalidRGBException(sRed, sGreen, sBlue, node.Name, node.ParentNode.Name, e);
            }
            catch(OverflowException e)
            {
                throw new InvalidRGBException(sRed, sGreen, sBlue, node.Name, node.ParentNode.Name, e);
            }
		    color = ColorFromRGB(red, green, blue);
            return color;
        }

        private static byte TransparencyFromNode(XmlNode node)
        {
            byte transp = s_defaultTransparency;
            XmlAttribute transpAttr = node.Attributes[s_transparencyAttr];
            try
            {
                double percentTransp = double.Parse(transpAttr.Value);
                if (percentTransp < s_minPercentTransp || percentTransp > s_maxPercentTransp)
                {
                    throw new Exception(
                        string.Format("Invalid transparency=\"{0}\" value for <{1}><{2}> symbology: it has to be between {3} and {4}",
                                      transpAttr.Value, node.ParentNode.Name, node.Name, s_minPercentTransp, s_maxPercentTransp));
                }
                transp = (byte)((double)s_defaultTransparency * (percentTransp / 100.0));
            }
            catch(ArgumentNullException e)
            {
                throw new InvalidTransparencyException(transpAttr.Value, node.Name, node.ParentNode.Name, e);
            }
            catch(FormatException e)
            {
                throw new InvalidTransparencyException(transpAttr.Value, node.Name, node.ParentNode.Name, e);
            }
            catch(OverflowException e)
            {
                throw new InvalidTransparencyException(transpAttr.Value, node.Name, node.ParentNode.Name, e);
            }
		    return transp;
	    }

        private static byte WeightFromNode(XmlNode node)
        {
            byte weight = s_defaultWeight;
            XmlAttribute weightAttr = node.Attributes[s_weightAttr];
            try
            {
                weight = byte.Parse(weightAttr.Value);
                if (weight < s_minWeight || weight > s_maxWeight)
                {
                    throw new Exception(string.Format("Invalid weight=\"{0}\" value for <{1}><{2}> symbology: it has to be between {3} and {4}",
                                                      weight, node.ParentNode.Name, node.Name, s_minWeight, s_maxWeight));
                }
            }
            catch(ArgumentNullException e)
            {
                throw new InvalidWeightException(weightAttr.Value, node.Name, node.ParentNode.Name, e);
            }
            catch(FormatException e)
            {
                throw new InvalidWeightException(weightAttr.Value, node.Name, node.ParentNode.Name, e);
            }
            catch(OverflowException e)
            {
                throw new InvalidWeightException(weightAttr.Value, node.Name, node.ParentNode.Name, e);
            }
		    return weight;
	    }

        public Symbology(XmlNode symbology)
        {
            Reset();
            if (symbology != null)
            {
                Type = symbology.Name;
                XmlAttribute nameAttr = symbology.Attributes[s_nameAttr];  
                if (nameAttr != null)
                {
                    Name = nameAttr.Value;
                }
                else
                {
                    Name = symbology.Name;
                }
                
                XmlNode fillNode = symbology.SelectSingleNode(s_fillNode);
                if (fillNode != null)
                {
                    FillColor = ColorFromNode(fillNode);
                    Transparency = TransparencyFromNode(fillNode);
                }
                
                XmlNode outlineNode = symbology.SelectSingleNode(s_outlineNode);
                if (outlineNode != null)
                {
                    OutlineColor = ColorFromNode(outlineNode);
                    Weight = WeightFromNode(outlineNode);
                }
            }
        }

        public int FillColor
        {
            get { return m_fillColor; }
            set { m_fillColor = value; }
        }

        public int OutlineColor
        {
            get { return m_outlineColor; }
            set { m_outlineColor = value; }
        }

        public byte Transparency
        {
            get { return m_transparency; }
            set { m_transparency = value; }
        }

        public byte Weight
        {
            get { return m_weight; }
            set 
            { 
                if (value >= s_minWeight && value <= s_maxWeight)
                {
                    m_weight = value;
                }
            }
        }

        public string Type
        {
            get { return m_type; }
            set { m_type = value; }
        }

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        public XmlElement ToXMLElement(XmlDocument xmlDocument)
        {
            XmlElement symbology = xmlDocument.CreateElement(Type);
            XmlElement fillElement = xmlDocument.CreateElement(s_fillNode);
            XmlElement outlineElement = xmlDocument.CreateElement(s_outlineNode);
      
            symbology.SetAttribute(s_nameAttr, Name);
            fillElement.SetAttribute(s_rgbAttr, FillColor.ToString());
            fillElement.SetAttribute(s_transparencyAttr, Transparency.ToString());
            outlineElement.SetAttribute(s_rgbAttr, OutlineColor.ToString());
            outlineElement.SetAttribute(s_weightAttr, Weight.ToString());
     
            symbology.AppendChild(fillElement);
            symbology.AppendChild(outlineElement);

            return symbology;
        }

        private void Reset()
        {
            Type = s_defaultType;
            Name = s_defaultName;
            FillColor = s_defaultFillColor;
            OutlineColor = s_defaultOutlineColor;
            Transparency = s_defaultTransparency;
            Weight = s_defaultWeight;
        }
    }
    
    public class Symbologies
    {
        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  V A R I A B L E S
        private System.Collections.ArrayList m_symbologies; //!< List of symbologies

        ///////////////////////////////////////////////////////////////////////////
        // M E M B E R  F U N C T I O N S
        public Symbologies(XmlNode symbologies)
        {
            m_symbologies = new System.Collections.ArrayList();
            Load(symbologies);
        }

        public void Load(XmlNode symbologies)
        {
            if (symbologies != null && 
                symbologies.ChildNodes != null && 
                String.Compare(symbologies.Name, Spatial.PWSpatialConstants.SPATIAL_SYMB_CONFIG_NODE, StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                if (m_symbologies.Capacity < symbologies.ChildNodes.Count)
                {
                    m_symbologies.Capacity = symbologies.ChildNodes.Count;
                }
                m_symbologies.Clear();

                // Load the <document>, <subfolder> and <folder> symbology nodes and 
                // add them to the symbology list
                XmlNodeList docs = symbologies.SelectNodes(DocumentElement.s_documentTypeName);
                foreach (XmlNode node in docs)
                {
                    m_symbologies.Add(new Symbology(node));
                }
                XmlNodeList subfolders = symbologies.SelectNodes(SubFolderElement.s_subfolderTypeName);
                foreach (XmlNode node in subfolders)
                {
                    m_symbologies.Add(new Symbology(node));
                }
                XmlNodeList folders = symbologies.SelectNodes(FolderElement.s_folderTypeName);
                foreach (XmlNode node in folders)
                {
                    m_symbologies.Add(new Symbology(node));
                }
            }
        }

        public XmlElement ToXMLElement(XmlDocument xmlDocument)
        {
            XmlElement symbolgiesElem = null;
            if (m_symbologies.Count > 0)
            {
                symbolgiesElem = xmlDocument.CreateElement(Spatial.PWSpatialConstants.SPATIAL_SYMB_CONFIG_NODE);
                foreach (Symbology symbology in m_symbologies)
                {
                    symbolgiesElem.AppendChild(symbology.ToXMLElement(xmlDocument));
                }
            }
            return symbolgiesElem;
        }
    }
}
