using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Xml;

namespace PwdiProject
{
    /// <summary>
    /// Item in PWDI project.
    /// </summary>
    public class ProjectItem : NamedWithAttachments, IWithParentFolder, ILinkedItem
    {
        /// <summary>
        /// Reference to the linked document in a repository.
        /// </summary>
        [Browsable(false)]
        public RepositoryObjectRef Document;
        /// <summary>
        /// Tags attached to this item.
        /// </summary>
        [Browsable(false)]
        public List<string> ItemTags;
        /// <summary>
        /// Identifier of the model.
        /// </summary>
        [Browsable(false)]
        public int ModelId;
        /// <summary>
        /// Name of the source model document.
        /// </summary>
        [Browsable(false)]
        public string SourceModelDocumentName;
        /// <summary>
        /// Identifier of the source model document.
        /// </summary>
        [Browsable(false)]
        public Guid SourceModelDocumentId;
        /// <summary>
        /// View of the source model.
        /// </summary>
        [Browsable(false)]
        public string SourceModelView;
        /// <summary>
        /// Tag separator literal.
        /// </summary>
        public const char TagSeparator = ',';
        /// <summary>
        /// Creates new instance of <see cref="ProjectItem"/> class.
        /// </summary>
        public ProjectItem()
        {
            ItemTags = new List<string>();
            Attachments = new List<Attachment>();
            SourceModelDocumentId = Guid.Empty;
        }
        #region Properties
        /// <summary>
        /// Information type (a specific classification of an information item).
        /// Document types are defined in company standards, for example “drawing or report”.
        /// Terms used might import from external code list or from an sector specification.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Discipline")]
        public DisciplineType Discipline { get; set; }
        /// <summary>
        /// Xml element: StageType.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Phase")]
        public Phase Phase { get; set; }
        /// <summary>
        /// Information category (classification of an information item).
        /// Document categories are defined in ÖNORM B 1801-1/2:2021.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Type")]
        public InformationType Type { get; set; }
        /// <summary>
        ///Identification of the object according to the definition of the project's numbering definition.
        ///Hierarchical Structure: Project(Sector)-Classification(Building)-Level(Plan Level).Bautechnische Gewerk - Bauteil - Positionsnummer                        
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Number")]
        public string Number { get; set; }
        /// <summary>
        /// Role e.g: Lageplan; Genehmigungsplanung.
        /// Values from cs-docrole.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "DocumentRole")]
        public string FileRole { get; set; }
        /// <summary>
        /// Creator or editor (organization).
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Organisation")]
        public string Organisation { get; set; }
        /// <summary>
        /// Suitability of the information item for its intended purpose or re-use.
        /// Document labels can contain a status, revision index/version number, file name, date and/or attribute properties.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Suitability")]
        public Suitability Suitability { get; set; }
        /// <summary>
        /// Label of the version in Document Management System
        /// </summary>
        [Browsable(false)]
        public string DmsVersion { get; set; }
        /// <summary>
        /// Sequence number defined in Document Management System (for current version when exported).
        /// </summary>
        [Browsable(false)]
        public long DmsVersionSeq { get; set; }
        /// <summary>
        /// Version shown in details. Document Management System version label if present, otherwise version of linked item.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Version")]
        public string VersionDetailsUI
        {
            get
            {
                if (!string.IsNullOrEmpty(DmsVersion))
                    return DmsVersion;
                if (Version == "#0")
                    return LocalizedString.Initial;
                return Version;
            }
        }
        /// <summary>
        /// Version of item used in dialogs. 
        /// </summary>
        [Browsable(false), Display(ResourceType = typeof(LocalizedString), Name = "Version")]
        public string VersionUI
        {
            get
            {
                if (!string.IsNullOrEmpty(DmsVersion))
                    return DmsVersion;
                return Version;
            }
        }
        /// <summary>
        /// Version of linked item. 
        /// </summary>
        [Browsable(false), Display(ResourceType = typeof(LocalizedString), Name = "Version")]
        public string Version
        {
            get
            {
                if (Document == null)
                    return null;
                if (Document.Repository == null || Document.Repository.RepositoryType != RepositoryType.PW)
                    return null;
                int versionIndex = Document.RepositoryPath.IndexOf("?version=");
                if (versionIndex < 0)
                    return null;
                return Document.RepositoryPath.Substring(versionIndex + "?version=".Length);
            }
        }
        /// <summary>
        /// Linked path normally in a <see cref="LinkedWorkSpace"/>.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Document")]
        public string LinkedPath
        {
            get
            {
                if (Document == null)
                    return "";
                if (Document.Repository.RepositoryType == RepositoryType.RevitServer)
                    return Document.RepositoryId;
                else
                    return Document.RepositoryPath;
            }
        }
        /// <summary>
        /// Non-hierarchical keywords that are attached to this item.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Tags")]
        public string Tags
        {
            get
            {
                if (ItemTags.Any())
                    return ItemTags.Aggregate((string current, string next) => current + ", " + next);
                return "";
            }
        }
        /// <summary>
        /// Folder containing this item.
        /// </summary>
        [Browsable(false)]
        public ProjectFolder ParentFolder { get; set; }
        /// <summary>
        /// Mapping to handle the integration 
        /// </summary>
        [Browsable(false)]
        public Mapping AttributeMapping { get; set; }
        #region Serialisation
        /// <see cref="XmlSerializableObject"/>
        /// <param name="element"><see cref="XmlSerializableObject"/></param>
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            element.SetAttribute("Tags", ItemTags != null && ItemTags.Any()
                ? ItemTags.Aggregate((string current, string next) => current + "," + next)
                : "");
            element.SetAttribute("Category", ((int)Discipline).ToString());
            element.SetAttribute("Phase", ((int)Phase).ToString());
            element.SetAttribute("InformationType", ((int)Type).ToString());
            element.SetAttribute("Suitability", ((int)Suitability).ToString());
            element.SetAttribute("ModelId", ModelId.ToString());
            element.SetAttribute("IsActive", SerialisationUtils.ToNumString(IsActive));
            if (Document != null)
                SerialisationUtils.AppendObject(element, Document, "ItemDocument");
            element.SetAttribute("Number", Number ?? "");
            element.SetAttribute("FileRole", FileRole ?? "");
            element.SetAttribute("Organisation", Organisation ?? "");
            if (AttributeMapping != null)
                SerialisationUtils.AppendObjectAsRef(element, AttributeMapping, "Mapping");
            element.SetAttribute("SourceModelDocumentName", SourceModelDocumentName ?? "");
            element.SetAttribute("SourceModelView", SourceModelView ?? "");
            if (SourceModelDocumentId != Guid.Empty)
                element.SetAttribute("SourceModelDocumentNameId", SourceModelDocumentId.ToString());
            element.SetAttribute("DmsVersion", DmsVersion);
            if (DmsVersionSeq >= 0)
                element.SetAttribute("DmsVersionSeq", DmsVersionSeq.ToString());
        }
        /// <see cref="XmlSerializableObject"/>
        /// <param name="element"><see cref="XmlSerializableObject"/></param>
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            ItemTags = element.Attributes["Tags"].Value.Split(TagSeparator).ToList();
            var categoryAttr = element.Attributes["Category"];
            Discipline = (DisciplineType)(categoryAttr != null ? Int32.Parse(categoryAttr.Value) : (int)DisciplineType.Undefined);
            var stageAttr = element.Attributes["Phase"];
            Phase = (Phase)(stageAttr != null ? Int32.Parse(stageAttr.Value) : (int)Phase.Undefined);
            var typeAttr = element.Attributes["InformationType"];
            Type = (InformationType)(typeAttr != null ? Int32.Parse(typeAttr.Value) : (int)InformationType.Undefined);
            var suitabilityAttr = element.Attributes["Suitability"];
            Suitability = (Suitability)(suitabilityAttr != null ? Int32.Parse(suitabilityAttr.Value) : (int)Suitability.Undefined);
            var modelIdAttr = element.Attributes["ModelId"];
            ModelId = modelIdAttr != null ? Int32.Parse(modelIdAttr.Value) : 0;
            Document = SerialisationUtils.GetObject<RepositoryObjectRef>(element, "ItemDocument");
            var numberAttr = element.Attributes["Number"];
            Number = numberAttr != null ? numberAttr.Value : "";
            var fileRoleAttr = element.Attributes["FileRole"];
            FileRole = fileRoleAttr != null ? fileRoleAttr.Value : "";
            var orgAttr = element.Attributes["Organisation"];
            Organisation = orgAttr != null ? orgAttr.Value : "";
            AttributeMapping = SerialisationUtils.GetObjectRef<Mapping>(element, "Mapping");
            if (element.HasAttribute("SourceModelDocumentName"))
                SourceModelDocumentName = element.Attributes["SourceModelDocumentName"].Value;
            if (element.HasAttribute("SourceModelView"))
                SourceModelView = element.Attributes["SourceModelView"].Value;
            if (element.HasAttribute("SourceModelDocumentNameId"))
                SourceModelDocumentId = Guid.Parse(element.Attributes["SourceModelDocumentNameId"].Value);
            if (element.HasAttribute("IsActive"))
                IsActive = SerialisationUtils.ToNumBool(element.Attributes["IsActive"].Value);
            if (element.HasAttribute("DmsVersion"))
                DmsVersion = element.Attributes["DmsVersion"].Value;
            if (element.HasAttribute("DmsVersionSeq"))
            {
                DmsVersionSeq = -1;
                if (Int64.TryParse(element.Attributes["DmsVersionSeq"].Value, out Int64 seq))
                    DmsVersionSeq = seq;
            }
        }
        #endregion
        /// <see cref="XmlSerializableObject"/>
        /// <param name="objects"><see cref="XmlSerializableObject"/></param>
        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            if (AttributeMapping != null)
            {
                objects.TryGetValue(AttributeMapping.Id, out var obj);
                AttributeMapping = obj as Mapping;
            }
        }
        /// <summary>
        /// Is item stored in a PW repository?
        /// </summary>
        [Browsable(false)]
        public bool IsPwMapped
        {
            get
            {
                if (Document == null)
                    return false;
                if (Document.Repository.RepositoryType != RepositoryType.PW)
                    return false;
                return !string.IsNullOrEmpty(Document.RepositoryId);
            }
        }
        /// <summary>
        /// Is item stored in Project Share?
        /// </summary>
        [Browsable(false)]
        public bool IsProjectShareMapped
        {
            get
            {
                if (Document == null)
                    return false;
                if (Document.Repository.RepositoryType != RepositoryType.ProjectShare)
                    return false;
                return !string.IsNullOrEmpty(Document.RepositoryId);
            }
        }
        /// <summary>
        /// Is item stored in local workspace?
        /// </summary>
        [Browsable(false)]
        public bool IsLocallyMapped
        {
            get
            {
                if (Document == null)
                    return false;
                if (Document.Repository.RepositoryType != RepositoryType.Local)
                    return false;
                return !string.IsNullOrEmpty(Document.RepositoryId);
            }
        }
        /// <summary>
        /// Whole folder structure the item is in represented by list of folders in order from root to current.
        /// </summary>
        [Browsable(false)]
        public List<ProjectFolder> PresentationPath
        {
            get
            {
                var result = new List<ProjectFolder>();
                var current = ParentFolder;
                result.Add(current);
                while (current.ParentFolder != null)
                {
                    result.Add(current.ParentFolder);
                    current = current.ParentFolder;
                }
                result.Reverse();
                return result;
            }
        }
        /// <see cref="ILinkedItem"/>
        [Browsable(false)]
        public bool IsActive { get; set; }
        /// <summary>
        /// Is item a version other than the actual one in a PW repository?
        /// </summary>
        [Browsable(false)]
        public bool? IsVersion
        {
            get
            {
                if (Document == null)
                    return null;
                if (!IsPwMapped)
                    return null;
                if (string.IsNullOrEmpty(Document.ActualVersionRepositoryId))
                    return null;
                return Document.RepositoryId != Document.ActualVersionRepositoryId;
            }
        }
        /// <summary>
        /// Get path to represent actual version of item in a PW repository.
        /// </summary>
        public string GetActualVersionPath()
        {
            if (Document == null)
                return null;
            if (!IsPwMapped)
                return null;
            if (!string.IsNullOrEmpty(Document.ActualVersionRepositoryId))
            {
                var actualItem = ParentFolder.Items.FirstOrDefault(it => it.Document != null && it.Document.RepositoryId == Document.ActualVersionRepositoryId);
                if (actualItem != null)
                    return actualItem.Document.RepositoryPath;
            }
            var index = Document.RepositoryPath.IndexOf("?version=");
            if (index != -1)
                return Document.RepositoryPath.Substring(0, index);
            return Document.RepositoryPath;
        }

        /// <summary>
        /// Get items that represent alternate versions of PW item during one transaction (update/version of project).
        /// </summary>
        public List<ProjectItem> GetOtherVersions()
        {
            var result = new List<ProjectItem>();
            if (ParentFolder == null)
                return result;
            if (!IsPwMapped)
                return result;
            if (!string.IsNullOrEmpty(Document.ActualVersionRepositoryId))
                return ParentFolder.Items.Where(it => it.Document != null && it.Document.ActualVersionRepositoryId == Document.ActualVersionRepositoryId &&
                        it.Document.RepositoryId != Document.RepositoryId).ToList();
            var requiredPath = GetActualVersionPath();
            return ParentFolder.Items.Where(pit => ReferenceEquals(this, pit) == false && pit.GetActualVersionPath() == requiredPath).ToList();
        }
        #endregion
    }
}
