/*
 * Serializes an in-memory map model to one UTF-8 XML file by extending XmlTextWriter with a Write
 * method per kind of model object. The expected call order is CreateWriter, WriteStartData to open
 * the root element, WriteExportData, WriteEndData to close the root, then the base writer's Close.
 * WriteExportData fans out to the other Write methods in a fixed section order: block types, link
 * types, statuses, documents, map info, blocks and per-map data. The MapData object supplies the
 * lookup tables: document paths, node-to-map membership and original node owners. They decide
 * which optional attributes and child elements each block gets, and whether its linked document is
 * written.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Xml;
using System.Drawing;
using System.ComponentModel;
using DranoTo;

namespace DmxImportExport
{
    /// <summary>
    /// All element nesting relies on the base writer's open-element stack, so every
    /// WriteStartElement here needs a matching WriteEndElement before the next sibling starts.
    /// </summary>
    class DmxXmlWriter : XmlTextWriter
    {
        /// <summary>
        /// The base constructor creates or overwrites the file at target and writes UTF-8 text to
        /// it.
        /// </summary>
        internal DmxXmlWriter(string target)
            : base(target, Encoding.UTF8)
        {
        }

        /// <summary>
        /// Factory that makes sure the target's folder exists before the file is opened.
        /// </summary>
        public static DmxXmlWriter CreateWriter(string targetFileName)
        {
            // Any failure while creating the folder is ignored. If the folder is still missing,
            // the base constructor throws when it opens the file.
            try
            {
                FileInfo fi = new FileInfo(targetFileName);
                Directory.CreateDirectory(fi.DirectoryName);
            }
            catch
            {
            }
            // The writer is returned with nothing written yet; the caller must call WriteStartData
            // next.
            DmxXmlWriter xw = new DmxXmlWriter(targetFileName);
            return xw;
        }

        /// <summary>
        ///  write header info, should always be called
        /// </summary>
        public void WriteStartData()
        {
            // The root element is named Maps, the same name as the inner section written later in
            // WriteExportData. A reader must tell them apart by depth.
            WriteStartElement("Maps");
        }

        /// <summary>
        /// should be called upon closing the xml file
        /// </summary>
        public void WriteEndData()
        {
            // Closes whichever element is currently open, so it only closes the root when every
            // section element has already been ended.
            WriteEndElement();
        }

        /// <summary>
        /// Writes every section of the export, each as a container element that is written even
        /// when its collection is empty. Block and parameter elements refer to types, statuses,
        /// maps and documents by ID, so readers can resolve them against the earlier sections.
        /// </summary>
        public void WriteExportData(MapData mapData)
        {
            WriteStartElement("BlockTypes");
            foreach (KNNodeType nodeType in mapData.nodeTypes.Values)
            {
                WriteBlockType(nodeType);
            }
            WriteEndElement();

            WriteStartElement("LinkTypes");
            foreach (KNLinkType linkType in mapData.linkTypes.Values)
            {
                WriteLinkType(linkType);
            }
            WriteEndElement();

            WriteStartElement("Statuses");
            foreach (KNStatus status in mapData.statuses.Values)
            {
                WriteStatus(status);
            }
            WriteEndElement();

            //documents
            WriteStartElement("Documents");
            // RootDir is written on the container, while each Document element carries only its ID
            // and name.
            WriteAttributeString("RootDir", mapData.rootProjectPath);
            foreach (RepositoryDoc doc in mapData.documents.Values)
            {
                // Relation data is included only when document export is enabled, that is when
                // skipDocuments is false.
                WriteDocument(doc, !mapData.skipDocuments);
            }
            WriteEndElement();

            //maps
            WriteStartElement("Maps");
            foreach (KNDesignMap map in mapData.maps.Values)
            {
                // A map without an entry in documentPaths still gets a Path attribute, with an
                // empty value.
                string mapPath = "";
                if (mapData.documentPaths.ContainsKey(map.ID))
                {
                    mapPath = mapData.documentPaths[map.ID];
                }
                WriteMapInfo(map, mapPath);
            }
            // WriteEndData only calls WriteEndElement, so here it closes the inner Maps section
            // opened above, not the root.
            WriteEndData();

            //blocks
            WriteStartElement("Blocks");
            foreach (KNDesignMapNode block in mapData.nodes.Values)
            {
                // Stays null when the node belongs to no map in nodesToMaps. WriteBlock then
                // writes no Maps child and treats every owner map as foreign.
                List<string> blockMaps = null;
                if (mapData.nodesToMaps.ContainsKey(block.KNNode.ID))
                {
                    blockMaps = mapData.nodesToMaps[block.KNNode.ID];
                }

                // True only when the block's node has a legacy object that points to a document.
                bool hasDocument =
                        block.KNNode.LegacyObject != null &&
                        null != block.KNNode.LegacyObject.Document;

                // The lookup upper-cases the ID because WriteDocument writes IDs upper-cased; keys
                // in documents are expected in that form. A block is skipped when documents are
                // off globally, or when its document is not among those being exported.
                bool skipDocument =(mapData.skipDocuments
                        || (hasDocument && !mapData.documents.ContainsKey(block.KNNode.LegacyObject.Document.ID.ToUpper())
                        ));
                
                // if skipDocument is true for the block but map has a document as native object and document is being exported then reset.
                if (skipDocument)
                {
                    // The reset applies only when the skip came from the document being absent,
                    // never when documents are switched off globally.
                    if (hasDocument && !mapData.skipDocuments)
                    {
                        // For a PWDocLinker object, the document may be one that an exported map
                        // is attached to. For example, the block's document ID "ab12" is missing
                        // from documents, but a map's Document ID is "AB12"; the upper-cased IDs
                        // match, so the legacy object is still written.
                        if (block.KNNode.LegacyObject.LegacyObjectType.Name == "PWDocLinker")
                        {
                            foreach (KNDesignMap map in mapData.maps.Values)
                            {
                                if (map.Document != null && map.Document.ID.ToUpper() == block.KNNode.LegacyObject.Document.ID.ToUpper())
                                {
                                    skipDocument = false;
                                    break;
                                }
                            }
                        }
                    }
                }

                // originalNodeOwners lets WriteBlock tell, for each parameter, whether its owning
                // map is one of this block's own maps.
                WriteBlock(block, blockMaps, mapData.originalNodeOwners,skipDocument);
            }
            WriteEndElement();

            //other data (Maps data, Groups, Links, View, Parameter properties)
            WriteStartElement("MapsData");
            // This section is written after Blocks, so map content that lists block IDs follows
            // the block definitions.
            foreach (KNDesignMap map in mapData.maps.Values)
            {
                WriteMap(map);
            }
            WriteEndElement();
        }

        /// <summary>
        /// The ID is upper-cased so it matches the upper-cased document IDs that blocks and maps
        /// write.
        /// </summary>
        public void WriteDocument(RepositoryDoc document, bool documentFilesExported)
        {
            WriteStartElement("Document");
            WriteAttributeString("ID", document.ID.ToUpper());
            WriteAttributeString("Name", document.Name);
            if (documentFilesExported)
            {
                string relationXml = document.RelationsXml;
                if (!string.IsNullOrEmpty(relationXml))
                {
                    WriteStartElement("Relations");
                    using (StringReader sr = new StringReader(relationXml))
                    {
                        using (XmlTextReader xr = new XmlTextReader(sr))
                        {
                            // Copies the stored relations XML as a subtree of Relations. Passing
                            // false leaves out attributes that only come from DTD defaults, and
                            // malformed relation text throws here while Document is still open.
                            WriteNode(xr, false);
                        }
                    }
                    WriteEndElement();
                }
            }
            WriteEndElement();
        }

        /// <summary>
        /// Writes a map's header entry. DocID appears only when the map is attached to a document,
        /// and Path may be empty.
        /// </summary>
        public void WriteMapInfo(KNDesignMap map, string mapPath)
        {
            WriteStartElement("MapInfo");
            WriteAttributeString("Name", map.Name);
            WriteAttributeString("ID", map.ID);
            if (map.Document != null)
            {
                WriteAttributeString("DocID", map.Document.ID.ToUpper());
            }
            WriteAttributeString("Path", mapPath);
            WriteEndElement();
        }

        public void WriteMap(KNDesignMap map)
        {
            WriteStartElement("Map");
            WriteAttributeString("ID", map.ID);
            // Root takes the map's AutomaticRoot value as is.
            WriteAttributeString("Root", map.AutomaticRoot);

            //links
            WriteStartElement("Links");
            foreach (KNLink link in map.Links)
            {
                WriteLink(link);
            }
            WriteEndElement();

            //groups
            WriteStartElement("Groups");
            foreach (KNDesignMapNodeGroup group in map.NodeGroups)
            {
                WriteGroup(group);
            }
            WriteEndElement();

            //views
            WriteStartElement("Views");
            foreach (KNDesignMapView view in map.Views)
            {
                WriteView(view);
            }
            WriteEndElement();

            //block display properties
            WriteStartElement("DisplayProperties");
            foreach (KNDesignMapNode block in map.Nodes)
            {
                // Only blocks whose display properties were changed get an entry, so readers
                // should use defaults for any block not listed.
                if (block.HasCustomizedDisplyProperty)
                {
                    WriteDisplayProperties(block);
                }
            }
            WriteEndElement();

            WriteEndElement();
        }

        /// <summary>
        /// Shape and Feature are written with ToString, so a reader must parse them back by that
        /// text form.
        /// </summary>
        public void WriteBlockType(KNNodeType nodeType)
        {
            WriteStartElement("BlockType");
            WriteAttributeString("ID", nodeType.ID);
            WriteAttributeString("DisplayName", nodeType.DisplayName);
            WriteAttributeString("Shape", nodeType.Shape.ToString());
            WriteAttributeString("Picture", nodeType.PictureName);
            WriteAttributeString("Feature", nodeType.Feature.ToString());
            WriteAttributeString("Status", nodeType.AllowedStatus);
            // The BlockTypeParameters element is omitted, not written empty, when there are no
            // default parameters.
            if (nodeType.DefaultParameters != null && nodeType.DefaultParameters.Count > 0)
            {
                WriteStartElement("BlockTypeParameters");
                foreach (KNNodeTypeAttribute parameter in nodeType.DefaultParameters)
                {
                    WriteStartElement("BlockTypeParameter");
                    WriteAttributeString("ID", parameter.attributeId);
                    WriteAttributeString("Name", parameter.attributeName);
                    WriteAttributeString("Value", parameter.attributeValue);
                    WriteAttributeString("Unit", parameter.unit);
                    WriteAttributeString("Flags", parameter.flags.ToString());
                    WriteEndElement();
                }
                WriteEndElement();
            }
            WriteEndElement();
        }

        /// <summary>
        /// Flag values are written with bool.ToString, giving "True" or "False".
        /// </summary>
        public void WriteLinkType(KNLinkType linkType)
        {
            WriteStartElement("LinkType");
            WriteAttributeString("ID", linkType.ID);
            WriteAttributeString("Name", linkType.Name);
            WriteAttributeString("TransferParameter", linkType.TransferParameter.ToString());
            WriteAttributeString("AffectAsDirection", linkType.AffectAsDirection.ToString());
            WriteAttributeString("CriticalPath", linkType.CriticalPath.ToString());
            WriteEndElement();
        }

        public void WriteStatus(KNStatus status)
        {
            WriteStartElement("Status");
            WriteAttributeString("ID", status.ID);
            WriteAttributeString("Name", status.DisplayName);
            WriteAttributeString("Picture", status.PictureName);
            WriteEndElement();
        }

        /// <summary>
        /// mapsList holds the IDs of the maps that contain this block and may be null.
        /// originalBlockOwners maps a node ID to the map it originally belonged to. skipDocument
        /// drops the LegacyObject element.
        /// </summary>
        public void WriteBlock(KNDesignMapNode block, List<string> mapsList, SortedDictionary<string, string> originalBlockOwners,bool skipDocument)
        {
            WriteStartElement("Block");
            WriteAttributeString("ID", block.KNNode.ID);
            WriteAttributeString("ShortText", block.KNNode.ShortText);
            WriteAttributeString("NodeTypeID", block.KNNode.NodeType.ID);
            WriteAttributeString("DisplayText", block.KNNode.DisplayText);
            WriteAttributeString("Rtf", block.KNNode.Rtf);
            WriteAttributeString("Status", block.KNNode.Status);
            WriteAttributeString("OwnerID", block.KNNode.OwnerID);
            // Duplicated is written only when true, so a missing attribute means false.
            if (block.Duplicated)
            {
                WriteAttributeString("Duplicated", block.Duplicated.ToString());
            }

            /// <LegacyObject>
            ///     <Reference />
            ///     <LinkStatus />
            ///     <ClassName />
            ///     <DocumentID />
            ///     <Name />
            ///     <OriginalType />
            ///     <SetupData />
            ///     <Type />
            ///     <Document>
            ///         <Name />
            ///         <ID />
            ///     </Document>
            /// </LegacyObject>
            if (!skipDocument && block.LegacyObject != null && block.LegacyObject.Document != null)
            {
                // Reference and LinkStatus come from the legacy object itself; the remaining
                // attributes come from its type descriptor.
                WriteStartElement("LegacyObject");
                WriteAttributeString("Reference", block.LegacyObject.Reference);
                WriteAttributeString("LinkStatus", block.LegacyObject.LinkStatus);
                WriteAttributeString("ClassName", block.LegacyObject.LegacyObjectType.ClassName);
                WriteAttributeString("DocumentID", block.LegacyObject.LegacyObjectType.DocumentID);
                WriteAttributeString("Name", block.LegacyObject.LegacyObjectType.Name);
                WriteAttributeString("OriginalType", block.LegacyObject.LegacyObjectType.OriginalType);
                WriteAttributeString("SetupData", block.LegacyObject.LegacyObjectType.SetupData);
                WriteAttributeString("Type", block.LegacyObject.LegacyObjectType.Type);

                WriteStartElement("Document");
                WriteAttributeString("Name", block.LegacyObject.Document.DisplayName);
                // Uses the document's GUID, upper-cased, so it matches the Document IDs written in
                // the Documents section.
                WriteAttributeString("ID", block.LegacyObject.Document.GuidID.ToString().ToUpper());
                WriteEndElement();

                WriteEndElement();
            }

            // No Parameters element is written when the node has no parameters.
            if (block.KNNode.Parameters.Count > 0)
            {
                //parameter
                WriteStartElement("Parameters");
                foreach (KNParameter parameter in block.KNNode.Parameters)
                {
                    WriteStartElement("Parameter");
                    WriteAttributeString("ID", parameter.ID);

                    KNDesignMapNode ownerNode = null;
                    string ownerMapId = "";
                    string nodeId = "";
                    // A native parameter belongs to this block, so its owner node is the block
                    // itself and its owner map is the block's own original map.
                    if (block.IsParameterNative(parameter))//this parameter is native to current block
                    {
                        ownerNode = null;
                        ownerMapId = originalBlockOwners.ContainsKey(block.KNNode.ID) ? originalBlockOwners[block.KNNode.ID] : "";
                        nodeId = block.KNNode.ID;
                        WriteAttributeString("Transferred", false.ToString());
                    }
                    else//this parameter is transfered from another block
                    {
                        // A transferred parameter is traced back through the design map to the
                        // block it came from, and that block's original map is used.
                        ownerNode = block.DesignMap.GetParameterOwner(parameter, block, null);
                        ownerMapId = originalBlockOwners.ContainsKey(ownerNode.KNNode.ID) ? originalBlockOwners[ownerNode.KNNode.ID] : "";
                        nodeId = ownerNode.KNNode.ID;
                        WriteAttributeString("Transferred", true.ToString());
                    }

                    WriteAttributeString("Direction", parameter.Direction);
                    WriteAttributeString("Include", parameter.Include.ToString());
                    WriteAttributeString("IsDefault", parameter.IsDefault.ToString());
                    WriteAttributeString("IsReadOnly", parameter.IsReadOnly.ToString());
                    WriteAttributeString("Name", parameter.Name);
                    WriteAttributeString("Value", parameter.Value);
                    WriteAttributeString("Unit", parameter.Unit);
                    WriteAttributeString("Reference", parameter.Reference);
                    WriteAttributeString("ReferenceID", parameter.ReferenceID);
                    // OwnerNodeID is written only when the owner's original map is known and is
                    // not one of this block's maps. For example, a block in maps M1 and M2 with a
                    // parameter owned by node N originally in M3 gets OwnerNodeID N. Had N been in
                    // M1, the attribute would be omitted.
                    if (!string.IsNullOrEmpty(ownerMapId) && (mapsList == null || !mapsList.Contains(ownerMapId)) &&
                        !string.IsNullOrEmpty(nodeId))
                    {
                        WriteAttributeString("OwnerNodeID", nodeId);
                    }
                    WriteEndElement();
                }
                WriteEndElement();
            }

            //condition
            if (!string.IsNullOrEmpty(block.KNNode.Condition))
            {
                WriteStartElement("Condition");
                // A condition without a condition parameter is written with an empty Name.
                WriteAttributeString("Name", block.KNNode.ConditionParameter != null ? block.KNNode.ConditionParameter.Name : "");
                WriteAttributeString("Value", block.KNNode.Condition);
                WriteEndElement();
            }

            //conditional looks
            if (block.KNNode.ConditionalLooks != null && block.KNNode.ConditionalLooks.Count > 0)
            {
                WriteStartElement("ConditionalLooks");
                foreach (KNBlockDynamicLook look in block.KNNode.ConditionalLooks)
                {
                    WriteStartElement("ConditionalLooksItem");
                    // Colors are stored as signed ARGB integers; opaque red, for example, becomes
                    // -65536.
                    WriteAttributeString("BlockColor", look.BlockColor.ToArgb().ToString());
                    WriteAttributeString("Condition", look.Condition);
                    WriteEndElement();
                }
                WriteEndElement();
            }

            // Lists the maps the block belongs to, taken from nodesToMaps, so a reader can rebuild
            // membership.
            if (mapsList != null && mapsList.Count > 0)
            {
                WriteStartElement("Maps");
                foreach (string mapId in mapsList)
                {
                    WriteStartElement("Map");
                    WriteAttributeString("ID", mapId);
                    WriteEndElement();
                }
                WriteEndElement();
            }

            WriteEndElement();
        }

        /// <summary>
        /// Groups store only member block IDs and link endpoints; the link type is written once per
        /// link in the map's Links section.
        /// </summary>
        public void WriteGroup(KNDesignMapNodeGroup group)
        {
            WriteStartElement("Group");
            WriteAttributeString("ID", group.ID);
            foreach ( KNDesignMapNode node in group.Nodes)
            {
                WriteStartElement("Block");
                WriteAttributeString("ID", node.KNNode.ID);
                WriteEndElement();
            }
            foreach (KNLink link in group.Links)
            {
                WriteStartElement("Link");
                WriteAttributeString("FromNodeID", link.FromNodeID);
                WriteAttributeString("ToNodeID", link.ToNodeID);
                WriteEndElement();
            }
            
            WriteEndElement();
       }

        /// <summary>
        /// LinkTypeID refers to an entry in the LinkTypes section written earlier.
        /// </summary>
        public void WriteLink(KNLink link)
        {
            WriteStartElement("Link");
            WriteAttributeString("LinkTypeID", link.LinkType.ID);
            WriteAttributeString("FromNodeID", link.FromNodeID);
            WriteAttributeString("ToNodeID", link.ToNodeID);
            WriteEndElement();
        }

        /// <summary>
        /// Views store layout only: node positions, group positions in the collapsed and expanded
        /// states, and link routing, all keyed by IDs.
        /// </summary>
        public void WriteView(KNDesignMapView view)
        {
            WriteStartElement("View");
            WriteAttributeString("Name", view.Name);
            WriteAttributeString("Orientation", view.Orientation.ToString());
            WriteAttributeString("ManualEdit", view.ManualEdit.ToString());

            //nodes
            WriteStartElement("Nodes");
            foreach (KNViewNodeInfo nInf in view.Nodes)
            {
                WriteStartElement("Node");
                WriteAttributeString("ID", nInf.ID);
                // Coordinates are formatted with the current culture, so a reader must parse them
                // with the same culture to read fractional values back.
                WriteAttributeString("X", nInf.Location.X.ToString());
                WriteAttributeString("Y", nInf.Location.Y.ToString());
                WriteEndElement();
            }
            WriteEndElement();

            //groups
            WriteStartElement("Groups");
            foreach (KNViewGroupInfo gInf in view.Groups)
            {
                WriteStartElement("Group");
                WriteAttributeString("ID", gInf.GroupID);
                WriteAttributeString("CollapsedX", gInf.CollapsedLocation.X.ToString());
                WriteAttributeString("CollapsedY", gInf.CollapsedLocation.Y.ToString());
                WriteAttributeString("ExpandedX", gInf.ExpandedLocation.X.ToString());
                WriteAttributeString("ExpandedY", gInf.ExpandedLocation.Y.ToString());
                WriteAttributeString("Root", gInf.Root);
                WriteAttributeString("Status", gInf.Status);
                WriteEndElement();
            }
            WriteEndElement();


            //links
            WriteStartElement("Links");
            foreach (KNViewLinkInfo ln in view.Links)
            {
                WriteStartElement("Link");
                WriteAttributeString("DstGroupID", ln.dstGroupID);
                WriteAttributeString("DstID", ln.dstID);
                WriteAttributeString("OrgGroupID", ln.orgGroupID);
                WriteAttributeString("OrgID", ln.orgID);
                WriteAttributeString("Style", ln.Style);
                // Points are written only for links that have explicit routing points; otherwise
                // the Points element is left out.
                if (ln.Points != null && ln.Points.Count > 0)
                {
                    WriteStartElement("Points");
                    foreach (PointF point in ln.Points)
                    {
                        WriteStartElement("Point");
                        WriteAttributeString("X", point.X.ToString());
                        WriteAttributeString("Y", point.Y.ToString());
                        WriteEndElement();
                    }
                    WriteEndElement();
                }
                WriteEndElement();
            }
            WriteEndElement();


            WriteEndElement();
        }

        /// <summary>
        /// Writes colors as ARGB integers and enum values by name, followed by a Font child that
        /// holds what is needed to rebuild the font.
        /// </summary>
        public void WriteDisplayProperties(KNDesignMapNode block)
        {
            WriteStartElement("BlockDisplayProperties");
            WriteAttributeString("ID", block.KNNode.ID);
            WriteAttributeString("BorderColor", block.DisplayProperty.BorderColor.ToArgb().ToString());
            WriteAttributeString("BorderDashStyle", block.DisplayProperty.BorderDashStyle.ToString());
            WriteAttributeString("BorderWidth", block.DisplayProperty.BorderWidth.ToString());
            WriteAttributeString("BlockColor", block.DisplayProperty.BlockColor.ToArgb().ToString());
            WriteAttributeString("GradientColor", block.DisplayProperty.GradientColor.ToArgb().ToString());
            WriteAttributeString("GradientMode", block.DisplayProperty.GradientMode.ToString());
            WriteAttributeString("ShowGradient", block.DisplayProperty.ShowGradient.ToString());
            WriteAttributeString("TextColor", block.DisplayProperty.TextColor.ToArgb().ToString());

            //font
            WriteStartElement("Font");
            // The family name, size, style, unit, character set and vertical flag are written
            // separately, so the reader builds a new Font from these values.
            WriteAttributeString("Name", block.DisplayProperty.Font.FontFamily.Name);
            WriteAttributeString("Size", block.DisplayProperty.Font.Size.ToString());
            WriteAttributeString("Style", block.DisplayProperty.Font.Style.ToString());
            WriteAttributeString("Unit", block.DisplayProperty.Font.Unit.ToString());
            WriteAttributeString("GdiCharSet", block.DisplayProperty.Font.GdiCharSet.ToString());
            WriteAttributeString("GdiVerticalFont", block.DisplayProperty.Font.GdiVerticalFont.ToString());
            WriteEndElement();

            WriteEndElement();
        }
    }
}
