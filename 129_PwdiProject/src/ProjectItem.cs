using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Xml;

namespace PwdiProject
{
    /// <summary>
    /// Information unit within PWDI
    /// </summary>
    public class ProjectItem : NamedWithAttachments, IWithParentFolder, ILinkedItem
    {
        public const char TagSeparator = ',';
        
        [Browsable(false)]
        public RepositoryObjectRef Document;
        [Browsable(false)]
        public List<string> ItemTags;

        /// <summary>
        /// Id of the element exchanged by the publisher tool.
        /// </summary>
        [Browsable(false)]
        public int ModelId;

        [Browsable(false)] 
        public string SourceModelDocumentName;
        [Browsable(false)] 
        public Guid SourceModelDocumentId;
        [Browsable(false)] 
        public string SourceModelView;

        public ProjectItem()
        {
            ItemTags = new List<string>();
            Attachments = new List<Attachment>();
            SourceModelDocumentId = Guid.Empty;
        }

        [Display(ResourceType = typeof(LocalizedString), Name = "Discipline")]
        public DisciplineType Discipline { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Phase")]
        public Phase Phase { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Type")]
        public InformationType Type { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Number")]
        public string Number { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "DocumentRole")]
        public string FileRole { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Organisation")]
        public string Organisation { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Suitability")]
        public Suitability Suitability { get; set; }

        /// <summary>
        /// Original version used when Item is not ProjectWise mapped
        /// </summary>
        [Browsable(false)]
        public string DmsVersion { get; set; }

        /// <summary>
        /// Version for UI with fallback
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Version")]
        public string VersionDetailsUI {
            get {
                if (!String.IsNullOrEmpty(DmsVersion))
                {
                    return DmsVersion;
                }

                if (Version == "#0")
                {
                    return LocalizedString.Initial;
                }

                return Version;
            }
        }
        
        /// <summary>
        /// Version for the grid
        /// </summary>
        [Browsable(false)]
        [Display(ResourceType = typeof(LocalizedString), Name = "Version")]
        public string VersionUI 
        {
            get
            {
                if (!String.IsNullOrEmpty(DmsVersion))
                {
                    return DmsVersion;
                }

               return Version;
            }
        }

        /// <summary>
        /// The instance version of a possible document. Can be null in non-pw maps.
        /// </summary>
        [Browsable(false)]
        [Display(ResourceType = typeof(LocalizedString), Name = "Version")]
        public string Version
        {
            get
            {
                // exchange case
                if (Document == null)
                {
                    return null;
                }

                if (Document.Repository == null)
                {
                    return null;
                }

                if (Document.Repository.RepositoryType != RepositoryType.PW)
                {
                    return null;
                }

                // try to get instance
                int index = Document.RepositoryPath.IndexOf("?version=");
                if (index < 0)
                {
                    return null;
                }

                return Document.RepositoryPath.Substring(index + "?version=".Length);
            }
        }

        /// <summary>
        /// UI representation of the LinkedPath property. Under a RevitServer mapping it's only a string identifier, othervise it's a path.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Document")]
        public string LinkedPath
        {
            get
            {
                if (Document == null)
                {
                    return "";
                }

                if (Document.Repository.RepositoryType == RepositoryType.RevitServer)
                {
                    return Document.RepositoryId;
                }
                else
                {
                    return Document.RepositoryPath;
                }
            }
        }

        [Display(ResourceType = typeof(LocalizedString), Name = "Tags")]
        public string Tags
        {
            get
            {
                if (ItemTags.Any())
                {
                    return ItemTags.Aggregate((current, next) => current + ", " + next);
                }
                else
                {
                    return "";
                }
            }
        }

        [Browsable(false)]
        public ProjectFolder ParentFolder { get; set; }

        /// <summary>
        /// Attribute mapping for the Item
        /// </summary>
        [Browsable(false)]
        public Mapping AttributeMapping { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            element.SetAttribute("Tags", ItemTags != null && ItemTags.Any() ? ItemTags.Aggregate((current, next) => current + TagSeparator + next) : "");
            element.SetAttribute("Category", ((int)Discipline).ToString());
            element.SetAttribute("Phase", ((int)Phase).ToString());
            element.SetAttribute("InformationType", ((int)Type).ToString());
            element.SetAttribute("Suitability", ((int)Suitability).ToString());
            element.SetAttribute("ModelId", ModelId.ToString());
            element.SetAttribute("IsActive", SerialisationUtils.ToNumString(IsActive));

            // element is null if repository is not a ProjectWise instance.
            if (Document != null)
            {
                SerialisationUtils.AppendObject(element, Document, "ItemDocument");
            }

            element.SetAttribute("Number", Number ?? "");
            element.SetAttribute("FileRole", FileRole ?? "");
            element.SetAttribute("Organisation", Organisation ?? "");

            if (AttributeMapping != null)
            {
                SerialisationUtils.AppendObjectAsRef(element, AttributeMapping, "Mapping");
            }

            element.SetAttribute("SourceModelDocumentName", SourceModelDocumentName ?? "");
            element.SetAttribute("SourceModelView", SourceModelView ?? "");
            if (SourceModelDocumentId != Guid.Empty)
            {
                element.SetAttribute("SourceModelDocumentNameId", SourceModelDocumentId.ToString());
            }

            element.SetAttribute("DmsVersion", DmsVersion);
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);

            ItemTags = element.Attributes["Tags"].Value.Split(TagSeparator).ToList();

            Discipline = (DisciplineType)int.Parse(element.Attributes["Category"].Value);
            Phase = (PwdiProject.Phase)int.Parse(element.Attributes["Phase"].Value);
            Type = (InformationType) int.Parse(element.Attributes["InformationType"].Value);
            Suitability = (Suitability)int.Parse(element.Attributes["Suitability"].Value);
            ModelId = int.Parse(element.Attributes["ModelId"].Value);

            // element is null if the repository is not a ProjectWise instance.
            Document = SerialisationUtils.GetObject<RepositoryObjectRef>(element, "ItemDocument");

            Number = element.Attributes["Number"].Value;
            FileRole = element.Attributes["FileRole"].Value;
            Organisation = element.Attributes["Organisation"].Value;

            AttributeMapping = SerialisationUtils.GetObjectRef<Mapping>(element, "Mapping");

            if (element.HasAttribute("SourceModelDocumentName"))
            {
                SourceModelDocumentName = element.Attributes["SourceModelDocumentName"].Value;
            }

            if (element.HasAttribute("SourceModelView"))
            {
                SourceModelView = element.Attributes["SourceModelView"].Value;
            }

            if (element.HasAttribute("SourceModelDocumentNameId"))
            {
                SourceModelDocumentId = Guid.Parse(element.Attributes["SourceModelDocumentNameId"].Value);
            }

            if (element.HasAttribute("IsActive"))
            {
                IsActive = SerialisationUtils.ToNumBool(element.Attributes["IsActive"].Value);
            }

            if (element.HasAttribute("DmsVersion"))
            {
                DmsVersion = element.Attributes["DmsVersion"].Value;
            }
        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            
            if (AttributeMapping != null)
            {
                objects.TryGetValue(AttributeMapping.Id, out NamedObject reference);
                AttributeMapping = reference as Mapping;
            }
        }

        /// <summary>
        /// True if it's a PW Item.
        /// </summary>
        [Browsable(false)]
        public bool IsPwMapped
        {
            get
            {
                if (Document == null)
                {
                    return false;
                }

                if (Document.Repository.RepositoryType != RepositoryType.PW)
                {
                    return false;
                }

                return !string.IsNullOrEmpty(Document.RepositoryId);
            }
        }

        /// <summary>
        /// True if it's a Project Share mapped Item.
        /// </summary>
        [Browsable(false)]
        public bool IsProjectShareMapped
        {
            get
            {
                if (Document == null)
                {
                    return false;
                }

                if (Document.Repository.RepositoryType != RepositoryType.ProjectShare)
                {
                    return false;
                }

                return !string.IsNullOrEmpty(Document.RepositoryId);
            }
        }

        /// <summary>
        /// True if it's a Local Project Item.
        /// </summary>
        [Browsable(false)]
        public bool IsLocallyMapped
        {
            get
            {
                if (Document == null)
                {
                    return false;
                }

                if (Document.Repository.RepositoryType != RepositoryType.Local)
                {
                    return false;
                }

                return !string.IsNullOrEmpty(Document.RepositoryId);
            }
        }

        /// <summary>
        /// Full ProjectFolder path for the current item, from the root folder down to the parent folder.
        /// </summary>
        [Browsable(false)]
        public List<ProjectFolder> PresentationPath
        {
            get
            {
                var output = new List<ProjectFolder>();

                ProjectFolder current = this.ParentFolder;
                output.Add(current);

                while (current.ParentFolder != null)
                {
                    output.Add(current.ParentFolder);
                    current = current.ParentFolder;
                }

                output.Reverse();
                return output;
            }
        }

        /// <summary>
        /// True if this item should be used in cases where this and other masked items exist.
        /// </summary>
        [Browsable(false)]
        public bool IsActive { get; set; }

        /// <summary>
        /// A project item should be at most one version of a document reference. There can be multiple masked Project Items with the same document reference version. 
        /// </summary>
        [Browsable(false)]
        public bool? IsVersion
        {
            get
            {
                if (Document == null)
                {
                    return null;
                }

                if (!IsPwMapped)
                {
                    return null;
                }

                if (string.IsNullOrEmpty(Document.ActualVersionRepositoryId))
                {
                    return null;
                }

                return Document.RepositoryId != Document.ActualVersionRepositoryId;
            }
        }

        /// <summary>
        /// Gets PW Path of the latest version of the current item.
        /// </summary>
        /// <returns></returns>
        public string GetActualVersionPath()
        {
            if (Document == null)
            {
                return null;
            }

            // non-pw
            if (!IsPwMapped)
            {
                return null;
            }

            // instance
            if (!string.IsNullOrEmpty(Document.ActualVersionRepositoryId))
            {
                var item = ParentFolder.Items.FirstOrDefault(it => it.Document != null && it.Document.RepositoryId == Document.ActualVersionRepositoryId);

                // It might point to a document that is not in the project. Then in fallback we return the instance path.
                if (item != null)
                {
                    return item.Document.RepositoryPath;
                }
            }

            // piece for path fallback
            int index = Document.RepositoryPath.IndexOf("?version=");
            if (-1 != index)
            {
                return Document.RepositoryPath.Substring(0, index);
            }

            return Document.RepositoryPath;
        }

        /// <summary>
        /// Gets Project Items in the same ProjectFolder that represent another versions of the same document.
        /// </summary>
        public List<ProjectItem> GetOtherVersions()
        {
            var output = new List<ProjectItem>();

            if (ParentFolder == null)
            {
                return output;
            }

            if (!IsPwMapped)
            {
                return output;
            }

            if (!string.IsNullOrEmpty(Document.ActualVersionRepositoryId)) // instance
            {
                return ParentFolder.Items.Where(it =>
                                it.Document != null &&
                                it.Document.ActualVersionRepositoryId == Document.ActualVersionRepositoryId &&
                                it.Document.RepositoryId != Document.RepositoryId  // if two items have same instance they are indentical versions. The only case when this happens is when we mask it twice for some unexpected reason.
                            )
                            .ToList();
            }
            else // path
            {
                string requiredPath = GetActualVersionPath();
                return ParentFolder.Items
                            .Where(pit => this != pit && pit.GetActualVersionPath() == requiredPath)
                            .ToList();
            }
        }
    }
}
