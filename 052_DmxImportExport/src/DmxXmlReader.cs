/*
 * Parses an exported map file into model objects: block types, link types, statuses, blocks with
 * their parameters, display properties, groups, views and links. The whole file is loaded as UTF-8
 * text and parsed from memory with whitespace nodes dropped. Each Read method expects the reader
 * to sit on the start tag of its element, takes the data from that tag's attributes, and consumes
 * the element and any children it knows. The caller can then call the next Read method for the
 * following element in document order. The dictionaries passed in translate exported IDs for
 * statuses, node types, link types, nodes and documents into the IDs used by the target system.
 * ReadBlock also hands back parameters, conditions, conditional looks and map IDs through by-ref
 * arguments, and colors are stored as packed ARGB integers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Text;
using System.Xml;
using DranoTo;

namespace DmxImportExport
{
	/// <summary>
	/// Reads the elements of an exported map file.
	/// </summary>
	internal class DmxXmlReader : System.Xml.XmlTextReader
	{
		/// <summary>
		/// Opens a file and returns a Reader
		/// </summary>
		public static DmxXmlReader CreateReader(string inputFile)
		{
            // File.ReadAllText reads and closes the file before parsing starts, so the parser
            // works only on the in-memory string.
            StringReader stringReader = new StringReader(File.ReadAllText(inputFile, Encoding.UTF8));
			DmxXmlReader reader = new DmxXmlReader(stringReader);
			
			return reader;
		}

		/// <summary>
		/// Internal Constructor. Called by CreateReader.
		/// </summary>
		internal DmxXmlReader(TextReader tr) : base(tr)
		{
			// Dropping whitespace nodes means each ReadStartElement or ReadEndElement lands
			// directly on the next element, which the Name checks in every Read method depend on.
			this.WhitespaceHandling = System.Xml.WhitespaceHandling.None;
		}



		/// <summary>
		/// reads the next BlockType
		/// puts the reader after the BlockType-Element (after ReadEndElement)!
		/// </summary>
		public KNNodeType ReadBlockType()
		{
			KNNodeType blockType = null;
			
			if (!this.EOF) 
			{
				blockType = new KNNodeType();
				blockType.ID			= this.GetAttribute("ID");
				blockType.DisplayName	= this.GetAttribute("DisplayName");
				// Feature and Shape are required: when an attribute is missing, GetAttribute
				// returns null and int.Parse throws.
				blockType.Feature		= int.Parse(this.GetAttribute("Feature"));
				blockType.Shape			= int.Parse(this.GetAttribute("Shape"));
				blockType.PictureName	= this.GetAttribute("Picture");
			}

			// The collection is created before the empty-element check, so a self-closing
			// BlockType still gets an empty DefaultParameters collection.
			KNNodeTypeAttributes attrs = new KNNodeTypeAttributes();

			// A self-closing element has no end tag and is consumed by the single ReadStartElement
			// in the else branch. A non-empty one needs its start tag read, its children walked,
			// and then ReadEndElement.
			if (!this.IsEmptyElement)
			{
				this.ReadStartElement("BlockType");

			
				// Each BlockTypeParameter carries its data only in attributes. ReadStartElement
				// steps past it, so the loop continues while the next sibling is another
				// BlockTypeParameter.
				if ((!this.EOF)&&(this.Name == "BlockTypeParameters"))
				{
					this.ReadStartElement("BlockTypeParameters");
					while ((!this.EOF) && (this.Name == "BlockTypeParameter"))
					{
						KNNodeTypeAttribute attr = new KNNodeTypeAttribute();
						attr.attributeId		= this.GetAttribute("ID");
						attr.attributeName		= this.GetAttribute("Name");
						attr.attributeValue		= this.GetAttribute("Value");
						attr.unit				= this.GetAttribute("Unit");
                        attr.flags              = int.Parse(this.GetAttribute("Flags"));

                        attrs.Add(attr);
						this.ReadStartElement();
					}
					this.ReadEndElement();
				}
				this.ReadEndElement();
			}
			else
			{
				this.ReadStartElement();
			}

			blockType.DefaultParameters = attrs;

			return blockType;
		}



		/// <summary>
		/// reads the next linktype
		/// puts the reader after the LinkType-Element (after ReadEndElement)!
		/// </summary>
		public KNLinkType ReadLinkType()
		{           
			KNLinkType linkType = null;

			if (!this.EOF) 
			{
				linkType = new KNLinkType();

				linkType.ID = this.GetAttribute("ID");
				linkType.Name = this.GetAttribute("Name");
				// bool.Parse accepts only "True" or "False", in any letter case, and throws on a
				// missing attribute.
				linkType.TransferParameter = bool.Parse(this.GetAttribute("TransferParameter"));
				linkType.AffectAsDirection = bool.Parse(this.GetAttribute("AffectAsDirection"));
				linkType.CriticalPath = bool.Parse(this.GetAttribute("CriticalPath"));
			}
			
			// For a self-closing element nothing is consumed here, so moving past it is left to
			// the caller.
			if (!this.IsEmptyElement)
			{
				this.ReadEndElement();
			}

			return linkType;
		}



		/// <summary>
		/// reads the next Status
		/// puts the reader after the Status-Element (after ReadEndElement)!
		/// </summary>
		public KNStatus ReadStatus()
		{           
			KNStatus status = null;

			if (!this.EOF) 
			{
				status = new KNStatus();
				status.ID = this.GetAttribute("ID");
				status.DisplayName = this.GetAttribute("Name");
				status.PictureName = this.GetAttribute("Picture");
			}
			
			if (!this.IsEmptyElement)
			{
				this.ReadEndElement();
			}

			return status;
		}


		/// <summary>
		/// Acts like GetAttribute when value is not null, else the nullValue is returned
		/// </summary>
		/// <param name="attrName"></param>
		/// <param name="nullValue"></param>
		/// <returns></returns>
		public string GetNVLAttribute(string attrName, string nullValue)
		{
			// Only an absent attribute yields nullValue; an attribute present with an empty value
			// returns the empty string.
			string attrValue = this.GetAttribute(attrName);
			if (attrValue == null)
			{
				return nullValue;
			}
			else
			{
				return attrValue;
			}
		}
		public string GetNVLAttribute(string attrName)
		{
			// The empty-string default lets callers apply string methods directly, as ReadBlock
			// does with ToUpper on Reference.
			return this.GetNVLAttribute(attrName, "");
		}


		/// <summary>
		/// Reads a block from the XML-Reader and returns the new Node
		/// </summary>
		/// <param name="nodetypes"></param>
		/// <param name="importDocuments"></param>
		/// <returns></returns>
        public KNNode ReadBlock(KNNodeTypes nodetypes, SortedDictionary<string, string> nodeTypeIDs, SortedDictionary<string,string> statusIDs, ref SortedDictionary<string,string> parmIDs
                                , ref SortedDictionary<string, List<KNParameter>> transferredParams, ref string conditionName, ref string condition
                                , bool importDocuments, SortedDictionary<string, KNDocument> docIDs, ref List<KNBlockDynamicLook> conditionalLook, ref List<string> mapIDs, ref KNParameters defaultParameters, out bool duplicated)
		{
			KNNode addedBlock = null;
            duplicated = false;

			if (!this.EOF) 
			{
			
				addedBlock = new KNNode();
				
				addedBlock.ID = this.GetAttribute("ID");
                addedBlock.ShortText = this.GetAttribute("ShortText");
                
                string displayText = this.GetAttribute("DisplayText");
                string rtf        = this.GetAttribute("Rtf");

                // DisplayText and Rtf are assigned only when non-empty, so the node keeps its own
                // values when the export left them blank.
                if (!string.IsNullOrEmpty(displayText))
                    addedBlock.DisplayText = displayText;
                
                if (!string.IsNullOrEmpty(rtf))
                    addedBlock.Rtf = rtf;

				// The exported status ID is translated through statusIDs. The indexer throws if
				// the ID was not registered there beforehand.
				addedBlock.Status = statusIDs[this.GetAttribute("Status")];
				
				addedBlock.OwnerID = this.GetAttribute("OwnerID");                
                // The node type is found in two steps: the exported ID is mapped through
                // nodeTypeIDs, then the mapped ID is looked up in nodetypes.
                KNNodeType nodeType = nodetypes.GetNodeType(nodeTypeIDs[this.GetAttribute("NodeTypeID")]);
                addedBlock.NodeType = nodeType;
			    // Duplicated is optional; TryParse leaves the out value false when the attribute
			    // is missing or not a boolean.
			    bool.TryParse(this.GetAttribute("Duplicated"), out duplicated);
            }

		    // Records whether the LegacyObject held a Document child. Later this decides whether
		    // each parameter gets Direction and Reference.
		    bool hasDocument = false;
			if (!this.IsEmptyElement)
			{
				// Transferred parameters are gathered per block and stored under the block's ID
				// once the element is fully read.
				List<KNParameter> transferredParameters = new List<KNParameter>();
				
				this.ReadStartElement("Block");

				// saved legacy-object-attribs
				if ((!this.EOF)&&(this.Name == "LegacyObject"))
				{
					KNLegacyObject legObj = new KNLegacyObject();					
					legObj.Reference	 = this.GetAttribute("Reference");
					legObj.LinkStatus	 = this.GetAttribute("LinkStatus");
                                        
					legObj.LegacyObjectType = new KNLegacyObjectType();
                    legObj.LegacyObjectType.Name = this.GetAttribute("Name");

					if (!this.IsEmptyElement)
					{
						this.ReadStartElement("LegacyObject");
					
						// saved legacy document (containing the corresponding file)
						if ((!this.EOF)&&(this.Name == "Document"))
						{							
							// The document ID is upper-cased before the lookup, so docIDs must be
							// keyed in upper case. An unknown ID leaves Document unset, but
							// hasDocument still becomes true.
							string docID = this.GetAttribute("ID").ToUpper();
							string name = this.GetAttribute("Name");
							
							this.ReadStartElement("Document");
							
							if (docIDs.ContainsKey(docID))
							{
								legObj.Document = docIDs[docID];
							}
							hasDocument = true;							
						}

						this.ReadEndElement();
					}

					// The LegacyObject element is always consumed, but it is attached to the block
					// only when documents are being imported.
					if (importDocuments)
					{
						addedBlock.LegacyObject = legObj;
					}
					
				}

				// get the parameters
				if ((!this.EOF)&&(this.Name == "Parameters"))
				{
                    // A fresh collection replaces whatever the caller passed in, so default
                    // parameters from earlier blocks are not merged.
                    defaultParameters = new KNParameters();					
					// IsEmptyElement must be captured before ReadStartElement, because afterwards
					// it describes the next node. For a self-closing Parameters element there is
					// no end tag to read.
					bool isEmpty = this.IsEmptyElement;
					this.ReadStartElement("Parameters");
					while ((!this.EOF)&&(this.Name == "Parameter"))
					{
						KNParameter parm = new KNParameter();

						bool isTransferred = false;
						bool.TryParse(this.GetAttribute("Transferred"), out isTransferred);
						
						string parmID = this.GetAttribute("ID");
						string ownerNodeID = this.GetAttribute("OwnerNodeID");
						
						// Parameters owned by another node get a composite key. For example, ID
						// "P1" with OwnerNodeID "N7" becomes "P1_N7", so the same parameter ID
						// from different owners stays apart.
						if (!string.IsNullOrEmpty(ownerNodeID))
							parmID = string.Format("{0}_{1}", parmID, ownerNodeID);
						
					
						// Include and IsReadOnly default to "False" when absent, so bool.Parse
						// throws only on a present, non-boolean value.
						parm.Include = bool.Parse(GetNVLAttribute("Include", "False"));
						parm.IsReadOnly = bool.Parse(GetNVLAttribute("IsReadOnly","False"));
						parm.Name = GetNVLAttribute("Name");
						parm.Value = GetNVLAttribute("Value");
						parm.Unit = GetNVLAttribute("Unit");
						
						string reference = GetNVLAttribute("Reference");
                        // Direction and Reference are copied in two cases. The first is when
                        // documents are imported and the block had a Document. The second is when
                        // Reference contains "EUNIT" in any letter case and the parameter has no
                        // owner node.
                        if ((importDocuments && hasDocument == true) ||
                            (reference.ToUpper().Contains("EUNIT") && string.IsNullOrEmpty(ownerNodeID)))
                        {
                            parm.Direction = GetNVLAttribute("Direction");
                            parm.Reference = GetNVLAttribute("Reference");

                        }

						// Each parameter goes to exactly one place: the transferred list, the
						// default parameters, or the block's own Parameters. Only the first two
						// keep parmID as their ID.
						if (isTransferred)
						{
                            parm.ID = parmID;    
							transferredParameters.Add(parm);
						}
						else
						{
                            string isDefault = this.GetAttribute("IsDefault");				
                            if (!string.IsNullOrEmpty(isDefault) && (bool.Parse(isDefault)))
                            {
                                parm.ID = parmID;    
                                defaultParameters.Add(parm);
                            }
                            else
                            {
                                // The ID held by the entry at the returned index is recorded in
                                // parmIDs under the exported or composite key. Later references to
                                // the exported ID can then be resolved.
                                int index = addedBlock.Parameters.Add(parm);
                                parmIDs[parmID] = addedBlock.Parameters[index].ID;
                            }
						}//end if
						this.ReadStartElement();	
					}//end while
					if (!isEmpty)
						this.ReadEndElement();		    		
				}



		
				// The caller's conditionName and condition are overwritten only when Value is
				// non-empty; otherwise they keep what was passed in.
				if ((!this.EOF)&&(this.Name == "Condition"))
				{					
					string condName= this.GetAttribute("Name");
			        string condValue = this.GetAttribute("Value");
                    if (!string.IsNullOrEmpty(condValue))
                    {
                        conditionName = condName;
                        condition = condValue;
                    }		
			        this.ReadStartElement();
				}

				// get the conditional looks
				if ((!this.EOF)&&(this.Name == "ConditionalLooks"))
				{
                    // A new list replaces the caller's. Each item's BlockColor is a packed ARGB
                    // integer decoded by GetColorFromInt.
                    conditionalLook = new List<KNBlockDynamicLook>();
					this.ReadStartElement("ConditionalLooks");
					while ((!this.EOF)&&(this.Name == "ConditionalLooksItem"))
					{						
						KNBlockDynamicLook look = new KNBlockDynamicLook(null);
						look.BlockColor = this.GetColorFromInt(int.Parse(this.GetAttribute("BlockColor")));						
						look.Condition= this.GetAttribute("Condition");
						conditionalLook.Add(look);						
						this.ReadStartElement();	
					}//end while
					this.ReadEndElement();		    		
                }

                //Get Maps
		        if ((!this.EOF) && (this.Name == "Maps"))
		        {
                    // The map whose ID equals the block's OwnerID is moved to the front, and the
                    // others keep document order. Example: OwnerID "M2" with maps M1, M2, M3 gives
                    // M2, M1, M3.
                    mapIDs = new List<string>();
		            this.ReadStartElement("Maps");
                    while ((!this.EOF) && (this.Name == "Map"))
                    {
                        string mapId = this.GetAttribute("ID");
                        if(addedBlock.OwnerID == mapId)
                        {
                            mapIDs.Insert(0, mapId);
                        }
                        else
                        {
                            mapIDs.Add(mapId);
                        }

                        
                        this.ReadStartElement();
                    }//end while
                    this.ReadEndElement();	
		        }

				// Closes the Block element opened by the ReadStartElement("Block") call above.
				this.ReadEndElement();

				// The indexer assignment replaces an earlier entry for the same block ID instead
				// of throwing.
				transferredParams[addedBlock.ID] = transferredParameters;
			}
			else
			{
				// A self-closing Block is consumed in one step, and transferredParams is left
				// unchanged for it.
				this.ReadStartElement();
			}

			return addedBlock;
		}


		/// <summary>
		/// Returns the ID of the block the properties belong to, or null when the reader is not on
		/// a BlockDisplayProperties element. displayProperty is replaced only in the first case.
		/// </summary>
		public string ReadBlockDisplayProperties(ref KNNodeDisplayProperty displayProperty)
		{		        
		    string blockID = null;
            if ((!this.EOF)
                && (this.Name == "BlockDisplayProperties"))
            {
                blockID = this.GetAttribute("ID");
                displayProperty = new KNNodeDisplayProperty(null);

                displayProperty.BorderColor = GetColorFromInt(int.Parse(this.GetAttribute("BorderColor")));
                // Enum.Parse accepts the member name or its numeric value as text.
                displayProperty.BorderDashStyle = (DashStyle)Enum.Parse(typeof(DashStyle), this.GetAttribute("BorderDashStyle"));
                displayProperty.BorderWidth = int.Parse(this.GetAttribute("BorderWidth"));
                displayProperty.BlockColor = GetColorFromInt(int.Parse(this.GetAttribute("BlockColor")));
                displayProperty.GradientColor = GetColorFromInt(int.Parse(this.GetAttribute("GradientColor")));
                displayProperty.GradientMode = (LinearGradientMode)Enum.Parse(typeof(LinearGradientMode), this.GetAttribute("GradientMode"));
                displayProperty.ShowGradient = bool.Parse(this.GetAttribute("ShowGradient"));
                displayProperty.TextColor = GetColorFromInt(int.Parse(this.GetAttribute("TextColor")));

                this.ReadStartElement("BlockDisplayProperties");
                if ((!this.EOF) && (this.Name == "Font"))
                {
                    string fontName = this.GetAttribute("Name");
                    // float.Parse uses the current culture, so the decimal separator in Size must
                    // match it.
                    float size = float.Parse(this.GetAttribute("Size"));
                    FontStyle style = (FontStyle)Enum.Parse(typeof(FontStyle), this.GetAttribute("Style"));
                    GraphicsUnit unit = (GraphicsUnit)Enum.Parse(typeof(GraphicsUnit), this.GetAttribute("Unit"));
                    byte gdiCharSet = byte.Parse(this.GetAttribute("GdiCharSet"));
                    bool gdiVerticalFont = bool.Parse(this.GetAttribute("GdiVerticalFont"));

                    // All six stored font properties are passed on, so style, unit, character set
                    // and the vertical flag come back as exported.
                    displayProperty.Font = new Font(fontName, size, style, unit, gdiCharSet, gdiVerticalFont);

                    this.ReadStartElement();

                }
                this.ReadEndElement();
                
            }


		    return blockID;
		}

		
		/// <summary>
		/// The output lists are always new, even at EOF. Block children must all come before Link
		/// children, because the first non-Block element ends the block loop.
		/// </summary>
		public void ReadGroup(ref string groupID, out List<string> nodeIDs, out List<KeyValuePair<string, string>> linkIDs)
		{
		    nodeIDs = new List<string>();
            linkIDs = new List<KeyValuePair<string, string>>();
				if (!this.EOF)
				{			
                    // Captured before the start tag is consumed; a self-closing Group has no end
                    // tag to read.
                    bool isEmpty = this.IsEmptyElement;
                    groupID = this.GetAttribute("ID");
                    this.ReadStartElement("Group");

                    // Add blocks to group
                    while ((!this.EOF) && (this.Name == "Block"))
                    {
                        nodeIDs.Add(this.GetAttribute("ID"));
                        this.ReadStartElement();
                    }
                    
                    //Add links to group
                    while ((!this.EOF) && (this.Name == "Link"))
                    {
                        // A grouped link has no ID of its own here and is identified by its pair
                        // of from and to node IDs.
                        linkIDs.Add(new KeyValuePair<string, string>(this.GetAttribute("FromNodeID"), this.GetAttribute("ToNodeID")));
                        this.ReadStartElement();
                    }
                    if (!isEmpty)
                        this.ReadEndElement();

				}
		
		}
		/// <summary>
		/// nodeIDs maps exported IDs to new ones for nodes and also for groups. Every reference
		/// inside the view is translated through it.
		/// </summary>
		public KNDesignMapView ReadView(KNDesignMap map, SortedDictionary<string, string> nodeIDs)
		{
			KNDesignMapView view = null;
			if (!this.EOF)
			{
				view = new KNDesignMapView(map);
				view.Name = this.GetAttribute("Name");
                view.ManualEdit = bool.Parse(this.GetAttribute("ManualEdit"));
				view.Orientation = (KNDesignMapView.enumOrientation)Enum.Parse(typeof(KNDesignMapView.enumOrientation), this.GetAttribute("Orientation"));
			}
				
			if (!this.IsEmptyElement)
			{					
				this.ReadStartElement("View");

				// get the nodes
				if ((!this.EOF)&&(this.Name == "Nodes"))
				{
					bool isEmpty = this.IsEmptyElement;
							
					this.ReadStartElement("Nodes");
					// A self-closing Nodes element was already passed by ReadStartElement, so
					// neither the loop nor an end tag applies to it.
					if (!isEmpty)
					{
						while (!this.EOF && (this.Name == "Node"))
						{
							KNViewNodeInfo viewNode = new KNViewNodeInfo();

							// The indexer throws if a view node refers to an ID missing from
							// nodeIDs.
							viewNode.ID = nodeIDs[this.GetAttribute("ID")];
							viewNode.Location = new PointF(float.Parse(this.GetAttribute("X")), float.Parse(this.GetAttribute("Y")));
							
							view.Nodes.Add(viewNode);

							this.ReadStartElement("Node");
						}
							
						this.ReadEndElement();
					}
				}
					
				// get the groups
				if ((!this.EOF)&&(this.Name == "Groups"))
				{
					bool isEmpty = this.IsEmptyElement;
							
					this.ReadStartElement("Groups");
					if (!isEmpty)
					{
						while (!this.EOF && (this.Name == "Group"))
						{
							KNViewGroupInfo viewGroup = new KNViewGroupInfo(view);

							viewGroup.GroupID = nodeIDs[this.GetAttribute("ID")];
							viewGroup.CollapsedLocation = new PointF(float.Parse(this.GetAttribute("CollapsedX")), float.Parse(this.GetAttribute("CollapsedY")));
							viewGroup.ExpandedLocation = new PointF(float.Parse(this.GetAttribute("ExpandedX")), float.Parse(this.GetAttribute("ExpandedY")));
                            // Root is optional and is translated only when present.
                            viewGroup.Root = this.GetAttribute("Root");
                            if (!string.IsNullOrEmpty(viewGroup.Root))
                            {
                                viewGroup.Root = nodeIDs[viewGroup.Root];    
                            }
                            
							viewGroup.Status = this.GetAttribute("Status");
							
							view.Groups.Add(viewGroup);

							this.ReadStartElement("Group");
						}
							
						this.ReadEndElement();
					}
				}

				// get the links
				if ((!this.EOF)&&(this.Name == "Links"))
				{
					bool isEmpty = this.IsEmptyElement;
							
					this.ReadStartElement("Links");
					if (!isEmpty)
					{
						while (!this.EOF && (this.Name == "Link"))
						{
							KNViewLinkInfo viewLink = new KNViewLinkInfo();

							// Each of the four endpoint references is optional; an empty or
							// missing value is kept as read instead of being looked up.
							viewLink.dstGroupID = this.GetAttribute("DstGroupID");
                            if (!string.IsNullOrEmpty(viewLink.dstGroupID))
                            {
                                viewLink.dstGroupID = nodeIDs[viewLink.dstGroupID];
                            }
							viewLink.dstID = this.GetAttribute("DstID");
                            if (!string.IsNullOrEmpty(viewLink.dstID))
                            {
                                viewLink.dstID = nodeIDs[viewLink.dstID];
                            }
                            viewLink.orgGroupID = this.GetAttribute("OrgGroupID");
                            if (!string.IsNullOrEmpty(viewLink.orgGroupID))
                            {
                                viewLink.orgGroupID = nodeIDs[viewLink.orgGroupID];
                            }
                            viewLink.orgID = this.GetAttribute("OrgID");
                            if (!string.IsNullOrEmpty(viewLink.orgID))
                            {
                                viewLink.orgID = nodeIDs[viewLink.orgID];
                            }
							viewLink.Style = this.GetAttribute("Style");
                            // A self-closing Link has no Points child, and its Points list stays
                            // empty. Otherwise the Link holds a Points element of Point children,
                            // and the two ReadEndElement calls close Points and then Link.
                            bool pointsExists = !this.IsEmptyElement;
							this.ReadStartElement("Link");

							viewLink.Points = new System.Collections.ArrayList();
                            if(pointsExists)
                            {
							this.ReadStartElement("Points");
                            while (!this.EOF && (this.Name == "Point"))
							{
								viewLink.Points.Add(new PointF(float.Parse(this.GetAttribute("X")), float.Parse(this.GetAttribute("Y"))));
								this.ReadStartElement("Point");
							}
							this.ReadEndElement();


							this.ReadEndElement();
                            }
							view.Links.Add(viewLink);
						}
							
						// Closes the Links element.
						this.ReadEndElement();
					}
				}

			    // Closes the View element.
			    this.ReadEndElement();
			}

			return view;
		}
		
		public KNLink ReadLink(KNLinkTypes linkTypes, SortedDictionary<string, string> linkTypeIDs)
		{
			KNLink link = null;
			
			if (!this.EOF)
			{			
				link = new KNLink();

				// The link type is mapped through linkTypeIDs and then resolved in linkTypes. From
				// and To node IDs are stored as exported.
				link.LinkType = linkTypes.GetLinkTypeByID(linkTypeIDs[this.GetAttribute("LinkTypeID")]);
				link.FromNodeID = this.GetAttribute("FromNodeID");
				link.ToNodeID = this.GetAttribute("ToNodeID");		        
			}		

			if (!this.IsEmptyElement)
			{
				this.ReadEndElement();
			}

			return link;
		}


		/// <summary>
		/// Splits a packed 32-bit ARGB integer into its four bytes. Example: 0xFFFF8000 gives A
		/// 255, R 255, G 128, B 0.
		/// </summary>
		private Color GetColorFromInt(int ARGBValue)
		{
			// The mask 0xFF000000 is a uint literal, so the AND is done in long without sign
			// extension. Shifting right by 24 then gives 0 to 255 even for negative inputs.
			int A = (int)((ARGBValue & 0xFF000000) >> (8 * 3));
			int R = ((ARGBValue & 0x00FF0000) >> (8 * 2));
			int G = ((ARGBValue & 0x0000FF00) >> (8 * 1));
			int B = (ARGBValue & 0x000000FF);

			return Color.FromArgb(A, R, G, B);
		}

	}
}
