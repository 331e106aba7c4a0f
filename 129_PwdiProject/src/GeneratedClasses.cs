using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Globalization;
using System.IO;
using System.Xml;


namespace PwdiProject
{
    /// <summary>
    /// Named persistable object
    /// </summary>
    public class NamedObject
    {
        [Display(ResourceType = typeof(LocalizedString), Name = "Name")]
        public string Name { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Description")]
        public string Description { get; set; }

        public override string ToString()
        {
            return Name;
        }

        [Browsable(false)]
        public Guid Id = Guid.NewGuid();
    }

    public class NamedObjectSerialisable : NamedObject, IXmlSerializable
    {
        public string GetXmlFileName()
        {
            return (Name.Length <= 100 ? Name : Name.Substring(0, 100)) + Id.ToString("N") + ".xml";
        }

        public virtual void ToXmlElement(XmlElement element)
        {
            element.SetAttribute("Name", Name);
            element.SetAttribute("Description", Description ?? "");
            element.SetAttribute("Id", Id.ToString());
        }

        public virtual void FromXmlElement(XmlElement element)
        {
            Name = element.Attributes["Name"].Value;
            Description = element.Attributes["Description"].Value;
            Id = Guid.Parse(element.Attributes["Id"].Value);
        }

        public virtual void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
        }
        public bool ToDetachedXml<T>(string fileName, List<T> extraObjects) where T : NamedObjectSerialisable
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                XmlElement root = doc.CreateNode(XmlNodeType.Element, GetType().Name, null) as XmlElement;
                doc.AppendChild(root);
                ToXmlElement(root);
                if (extraObjects != null && extraObjects.Count > 0)
                {
                    XmlElement listelement = doc.CreateNode(XmlNodeType.Element, "ExtraObjects", null) as XmlElement;
                    root.AppendChild(listelement);
                    foreach (T t in extraObjects)
                    {
                        XmlElement element = doc.CreateNode(XmlNodeType.Element, "ExtraObject", null) as XmlElement;
                        listelement.AppendChild(element);
                        t.ToXmlElement(element);
                    }
                }
                doc.Save(fileName);
            }
            catch
            {
                return false;
            }
            return true;
        }

        public bool FromDetachedXml<T>(string fileName, List<T> extraObjects) where T : NamedObjectSerialisable, new()
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.Load(fileName);
                FromXmlElement(doc.DocumentElement);
                if (extraObjects != null)
                {
                    XmlNode listNode = doc.DocumentElement.SelectSingleNode(".//ExtraObjects");
                    if (listNode != null)
                    {
                        foreach (XmlElement node in listNode)
                        {
                            T v = new T();
                            v.FromXmlElement(node);
                            extraObjects.Add(v);
                        }
                    }
                }
            }
            catch
            {
                return false;
            }
            return true;
        }
    }
    /// <summary>
    /// Base class of managed PW assets or projects
    /// </summary>
    public class NamedWithAttachments : NamedObjectSerialisable
    {
        /// <summary>
        /// Object attachments. To populate attachments, use ProjectPublisher.Instance.PopulateAttachments(Asset asset).
        /// </summary>
        [Browsable(false)]
        public List<Attachment> Attachments { get; set; }

        public void LinkAttachmentsToThis()
        {
            if (Attachments != null)
                Attachments.ForEach(at => at.MasterObject = this);
        }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            SerialisationUtils.AppendCollectionIntoRoot(element, Attachments, "Attachment");
        }
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            if (Attachments != null)
            {
                Attachments = SerialisationUtils.GetObjects<Attachment>(element, "Attachment");
            }
        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            foreach (var att in Attachments)
            {
                att.MasterObject = this;
                att.InitReferences(objects);
            }
        }

    }

    /// <summary>
    /// PW Asset
    /// </summary>
    public class Asset : NamedWithAttachments
    {

        public Asset()
        {
            // set empty lists by default


            _zones = new List<Zone>();
            _locations = new List<Location>();
            _levels = new List<Level>();
            _systems = new List<PwdiProject.System>();
            Attachments = new List<Attachment>();
        }

        /// <summary>
        /// List of managed PW Zones that belong to this asset.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Zone> Zones { get { return _zones; } }
        [Browsable(false)]
        List<Zone> _zones;

        /// <summary>
        /// List of managed PW Levels that belong to this asset.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Level> Levels { get { return _levels; } }
        [Browsable(false)]
        List<Level> _levels;
        /// <summary>
        /// List of managed PW Locations that belong to this asset.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Location> Locations { get { return _locations; } }
        [Browsable(false)]
        List<Location> _locations;
        /// <summary>
        /// List of managed PW Systems that belong to this asset.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<PwdiProject.System> Systems { get { return _systems; } }
        [Browsable(false)]
        List<PwdiProject.System> _systems;

        public void Add(Zone z)
        {
            _zones.Add(z);
            z.ParentAsset = this;
        }
        public void Add(Level l)
        {
            _levels.Add(l);
            l.ParentAsset = this;
        }
        public void Add(Location l)
        {
            _locations.Add(l);
            l.ParentAsset = this;
        }
        public void Add(PwdiProject.System s)
        {
            _systems.Add(s);
            s.ParentAsset = this;
        }
        public void Remove(Zone z)
        {
            _zones.Remove(z);
        }
        public void Remove(Level l)
        {
            _levels.Remove(l);
        }
        public void Remove(Location l)
        {
            _locations.Remove(l);
        }
        public void Remove(PwdiProject.System s)
        {
            _systems.Remove(s);
        }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            if (Zones != null)
            {
                SerialisationUtils.AppendCollectionAsRefs(element, _zones, "Zone");
            }
            if (Locations != null)
            {
                SerialisationUtils.AppendCollectionAsRefs(element, Locations, "Location");
            }
            if (Levels != null)
            {
                SerialisationUtils.AppendCollectionAsRefs(element, _levels, "Level");
            }

            if (Systems != null)
            {
                SerialisationUtils.AppendCollectionAsRefs(element, _systems, "System");
            }
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            _zones = SerialisationUtils.GetObjectRefs<Zone>(element, "Zone");
            _locations = SerialisationUtils.GetObjectRefs<Location>(element, "Location");
            _levels = SerialisationUtils.GetObjectRefs<Level>(element, "Level");
            _systems = SerialisationUtils.GetObjectRefs<PwdiProject.System>(element, "System");

        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            _zones = SerialisationUtils.InitReferences(Zones, objects);
            _locations = SerialisationUtils.InitReferences(Locations, objects);
            _levels = SerialisationUtils.InitReferences(Levels, objects);
            _systems = SerialisationUtils.InitReferences(Systems, objects);


            _zones.ForEach(s => s.ParentAsset = this);
            _locations.ForEach(s => s.ParentAsset = this);
            _levels.ForEach(s => s.ParentAsset = this);
            _systems.ForEach(s => s.ParentAsset = this);

        }
    }

    /// <summary>
    /// Base class for managed objects that are assigned to PW Assets.
    /// </summary>
    public class RepositoryObjectRef : NamedObjectSerialisable
    {
        /// <summary>
        /// Repository 
        /// </summary>
        public virtual Repository Repository { get; set; }
        public virtual string RepositoryPath { get; set; }
        public virtual string RepositoryId { get; set; }
        public virtual string OriginalName { get; set; }
        public virtual bool MetaDataSource { get; set; }
        public virtual string ParentRepositoryId { get; set; }
        public virtual string ActualVersionRepositoryId { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            element.SetAttribute("Repository", Repository.ToString());
            element.SetAttribute("RepositoryPath", RepositoryPath);
            element.SetAttribute("RepositoryID", RepositoryId);
            element.SetAttribute("OriginalName", OriginalName);
            element.SetAttribute("MetaDataSource", SerialisationUtils.ToNumString(MetaDataSource));
            element.SetAttribute("ParentRepositoryId", ParentRepositoryId);
            element.SetAttribute("ActualVersionRepositoryId", ActualVersionRepositoryId);
        }

        public override void FromXmlElement(XmlElement element)
        {
            Repository = new Repository(element.Attributes["Repository"].Value);
            RepositoryPath = element.Attributes["RepositoryPath"].Value;
            RepositoryId = element.Attributes["RepositoryID"].Value;

            XmlAttribute mnds = element.Attributes["MetaDataSource"];
            if (mnds != null)
                MetaDataSource = SerialisationUtils.ToNumBool(mnds.Value);

            XmlAttribute orig = element.Attributes["OriginalName"];
            if (orig != null)
                OriginalName = orig.Value;

            XmlAttribute parent = element.Attributes["ParentRepositoryId"];
            if (parent != null)
                ParentRepositoryId = parent.Value;

            XmlAttribute actual = element.Attributes["ActualVersionRepositoryId"];
            if (actual != null)
                ActualVersionRepositoryId = actual.Value;
        }

        static string GetFileName(string pwMoniker)
        {
            int idx0 = pwMoniker.LastIndexOf("\\") + 1;
            int fnlen = pwMoniker.IndexOf("?") < 0 ? pwMoniker.Length - idx0 : pwMoniker.IndexOf("?") - idx0;
            return pwMoniker.Substring(idx0, fnlen);
        }

        /// <summary>
        /// Obtains file name of the source file on the PW server or shared drive (for local projects).
        /// </summary>
        public string FileName
        {
            get
            {
                if (Repository.RepositoryType == global::PwdiProject.RepositoryType.Local)
                    return Path.GetFileName(RepositoryId);
                if (Repository.RepositoryType == global::PwdiProject.RepositoryType.PW)
                    return GetFileName(RepositoryPath);
                if (Repository.RepositoryType == global::PwdiProject.RepositoryType.ProjectShare)
                    return GetFileName(RepositoryPath);
                return "";
            }
        }
    }

    /// <summary>
    /// PW Asset attachment
    /// </summary>
    public class Attachment : RepositoryObjectRef
    {
        /// <summary>
        /// Attachment ID per Bentley Publishing Interface. If this value is zero the Published file will be saved in the folder without ProjectWise versioning.
        /// </summary>
        [Browsable(false)]
        public ulong AttachmentId { get; set; }

        public InformationType AttachmentType { get; set; }

        /// <summary>
        /// A reference to managed Project Item. 
        /// </summary>
        [Browsable(false)]
        public ProjectItem ProjectItem { get; set; }

        /// <summary>
        /// A reference to managed Project.
        /// </summary>
        [Browsable(false)]
        public NamedWithAttachments MasterObject { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            if (ProjectItem != null)
            {
                SerialisationUtils.AppendObjectAsRef(element, ProjectItem, "ProjectItem");

            }



            element.SetAttribute("AttachmentType", ((int)AttachmentType).ToString());
            element.SetAttribute("AttachmentId", AttachmentId.ToString());
            element.SetAttribute("Name", Name);

            element.SetAttribute("Description", Description ?? "");

            element.SetAttribute("Id", Id.ToString());
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);

            ProjectItem = SerialisationUtils.GetObjectRef<ProjectItem>(element, "ProjectItem");
            AttachmentType = (InformationType)int.Parse(element.Attributes["AttachmentType"].Value);
            AttachmentId = ulong.Parse(element.Attributes["AttachmentId"].Value);
            Name = element.Attributes["Name"].Value;
            Description = element.Attributes["Description"].Value;

            Id = Guid.Parse(element.Attributes["Id"].Value);
        }

        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            if (ProjectItem != null)
            {
                NamedObject v;
                objects.TryGetValue(ProjectItem.Id, out v);
                ProjectItem = v as ProjectItem;
            }
        }

        /// <summary>
        /// Obtains name of the target object to which this attachment is attached. Can be a name of the item or a document.
        /// </summary>
        [Browsable(false)]
        public string TargetName
        {
            get
            {
                if (ProjectItem != null)
                    return ProjectItem.Name;
                return RepositoryPath;
            }
        }

        [Browsable(false)]
        public override global::PwdiProject.Repository Repository
        {
            get
            {
                if (ProjectItem != null && ProjectItem.Document != null)
                    return ProjectItem.Document.Repository;
                return base.Repository;
            }
            set
            {
                base.Repository = value;
            }
        }

        [Browsable(false)]
        public override string RepositoryId
        {
            get
            {
                if (ProjectItem != null && ProjectItem.Document != null)
                    return ProjectItem.Document.RepositoryId;
                return base.RepositoryId;
            }
            set
            {
                base.RepositoryId = value;
            }
        }


        public override string RepositoryPath
        {
            get
            {
                if (ProjectItem != null && ProjectItem.Document != null)
                    return ProjectItem.Document.RepositoryPath;
                return base.RepositoryPath;
            }
            set
            {
                base.RepositoryPath = value;
            }
        }

        [Browsable(false)]
        public override bool MetaDataSource
        {
            get
            {
                if (ProjectItem != null && ProjectItem.Document != null)
                    return ProjectItem.Document.MetaDataSource;
                return base.MetaDataSource;
            }
            set
            {
                base.MetaDataSource = value;
            }
        }

        /// <summary>
        /// May be used by user code in any way. Not serialised and not saved.
        /// </summary>
        [Browsable(false)]
        public object Tag { get; set; }
    }

    /// <summary>
    /// Persistable Level of the asset. Levels are added to assets using Asset.Add function.
    /// </summary>
    public class Level : NamedWithAttachments, IAssetItem
    {
        public Level()
        {
            Attachments = new List<Attachment>();
        }
        /// <summary>
        /// Level number
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Levelnumber")]
        public int LevelNumber { get; set; }
        /// <summary>
        /// Level elevation
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Elevation")]
        public double Elevation { get; set; }

        [Browsable(false)]
        public Asset ParentAsset { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            element.SetAttribute("LevelNumber", LevelNumber.ToString(CultureInfo.InvariantCulture));
            element.SetAttribute("Elevation", Elevation.ToString(CultureInfo.InvariantCulture));
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            LevelNumber = int.Parse(element.Attributes["LevelNumber"].Value);
            Elevation = double.Parse(element.Attributes["Elevation"].Value, CultureInfo.InvariantCulture);
        }
    }

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class LocalizedString
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal LocalizedString()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((object.ReferenceEquals(resourceMan, null)))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("PwdiProject.LocalizedString", typeof(LocalizedString).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Activity.
        /// </summary>
        public static string Activity
        {
            get
            {
                return ResourceManager.GetString("Activity", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to CONNECT Project.
        /// </summary>
        public static string CONNECTProject
        {
            get
            {
                return ResourceManager.GetString("CONNECTProject", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Create new file if exist.
        /// </summary>
        public static string CreateNewFileIfExist
        {
            get
            {
                return ResourceManager.GetString("CreateNewFileIfExist", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Create versions on publish.
        /// </summary>
        public static string CreateVersionsOnPublish
        {
            get
            {
                return ResourceManager.GetString("CreateVersionsOnPublish", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Default PDF Printer.
        /// </summary>
        public static string DefaultPDFPrinter
        {
            get
            {
                return ResourceManager.GetString("DefaultPDFPrinter", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Description.
        /// </summary>
        public static string Description
        {
            get
            {
                return ResourceManager.GetString("Description", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Discipline.
        /// </summary>
        public static string Discipline
        {
            get
            {
                return ResourceManager.GetString("Discipline", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Document.
        /// </summary>
        public static string Document
        {
            get
            {
                return ResourceManager.GetString("Document", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Document role.
        /// </summary>
        public static string DocumentRole
        {
            get
            {
                return ResourceManager.GetString("DocumentRole", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Elevation.
        /// </summary>
        public static string Elevation
        {
            get
            {
                return ResourceManager.GetString("Elevation", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to From.
        /// </summary>
        public static string From
        {
            get
            {
                return ResourceManager.GetString("From", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Function.
        /// </summary>
        public static string Function
        {
            get
            {
                return ResourceManager.GetString("Function", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Levelnumber.
        /// </summary>
        public static string Levelnumber
        {
            get
            {
                return ResourceManager.GetString("Levelnumber", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Linked folder.
        /// </summary>
        public static string Linkedfolder
        {
            get
            {
                return ResourceManager.GetString("Linkedfolder", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Loaction.
        /// </summary>
        public static string Location
        {
            get
            {
                return ResourceManager.GetString("Location", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Mapped local folder.
        /// </summary>
        public static string Mappedlocalfolder
        {
            get
            {
                return ResourceManager.GetString("Mappedlocalfolder", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Mapping.
        /// </summary>
        public static string Mapping
        {
            get
            {
                return ResourceManager.GetString("Mapping", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to &lt;Project &apos;{0}&apos;&gt;.
        /// </summary>
        public static string Mapping_SourceUI_Project___0__
        {
            get
            {
                return ResourceManager.GetString("Mapping_SourceUI_Project___0__", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to &lt;Revit model &apos;{0}&apos;&gt;.
        /// </summary>
        public static string Mapping_SourceUI_Revit_Model___0__
        {
            get
            {
                return ResourceManager.GetString("Mapping_SourceUI_Revit_Model___0__", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to &lt;Environment &apos;{0}&apos;&gt;.
        /// </summary>
        public static string Mapping_TargetUI_Environment___0__
        {
            get
            {
                return ResourceManager.GetString("Mapping_TargetUI_Environment___0__", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Name.
        /// </summary>
        public static string Name
        {
            get
            {
                return ResourceManager.GetString("Name", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Naming rule.
        /// </summary>
        public static string NamingRule
        {
            get
            {
                return ResourceManager.GetString("NamingRule", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Number.
        /// </summary>
        public static string Number
        {
            get
            {
                return ResourceManager.GetString("Number", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Organisation.
        /// </summary>
        public static string Organisation
        {
            get
            {
                return ResourceManager.GetString("Organisation", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Phase.
        /// </summary>
        public static string Phase
        {
            get
            {
                return ResourceManager.GetString("Phase", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Populate with bound content.
        /// </summary>
        public static string PopulateWithBoundContent
        {
            get
            {
                return ResourceManager.GetString("PopulateWithBoundContent", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to ProjectWise user.
        /// </summary>
        public static string ProjectWiseuser
        {
            get
            {
                return ResourceManager.GetString("ProjectWiseuser", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Role.
        /// </summary>
        public static string Role
        {
            get
            {
                return ResourceManager.GetString("Role", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Roles.
        /// </summary>
        public static string Roles
        {
            get
            {
                return ResourceManager.GetString("Roles", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Suitability.
        /// </summary>
        public static string Suitability
        {
            get
            {
                return ResourceManager.GetString("Suitability", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Tags.
        /// </summary>
        public static string Tags
        {
            get
            {
                return ResourceManager.GetString("Tags", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to To.
        /// </summary>
        public static string To
        {
            get
            {
                return ResourceManager.GetString("To", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Type.
        /// </summary>
        public static string Type
        {
            get
            {
                return ResourceManager.GetString("Type", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Update attributes on open.
        /// </summary>
        public static string UpdateattributesonOpen
        {
            get
            {
                return ResourceManager.GetString("UpdateattributesonOpen", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Update attributes on publish.
        /// </summary>
        public static string UpdateattributesonPublish
        {
            get
            {
                return ResourceManager.GetString("UpdateattributesonPublish", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Synchronize folders on project open.
        /// </summary>
        public static string SynchronizeFoldersonProjectOpen
        {
            get
            {
                return ResourceManager.GetString("SynchronizeFoldersonProjectOpen", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Update project on open.
        /// </summary>
        public static string UpdateProjectonopen
        {
            get
            {
                return ResourceManager.GetString("UpdateProjectonopen", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Use copy instead symbolic links.
        /// </summary>
        public static string Usecopyinsteadsymboliclinks
        {
            get
            {
                return ResourceManager.GetString("Usecopyinsteadsymboliclinks", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Version.
        /// </summary>
        public static string Version
        {
            get
            {
                return ResourceManager.GetString("Version", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Work area.
        /// </summary>
        public static string WorkArea
        {
            get
            {
                return ResourceManager.GetString("WorkArea", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Initial.
        /// </summary>
        public static string Initial
        {
            get
            {
                return ResourceManager.GetString("Initial", resourceCulture);
            }
        }
    }
    /// <summary>
    /// Persistable Location of the asset. Locations are added to assets using Asset.Add function.
    /// </summary>
    public class Location : NamedWithAttachments, IAssetItem
    {
        public Location()
        {
            Attachments = new List<Attachment>();
        }

        [Browsable(false)]
        public Asset ParentAsset { get; set; }
        [Browsable(false)]
        public Zone ParentZone { get; set; }

    }

    /// <summary>
    /// Persistable mapping between the searchable properties (attributes) of documents and ProjectWise project properties.
    /// </summary>
    /// <remarks>
    /// Persistable mapping between the searchable properties (attributes) of documents and ProjectWise project properties.
    /// The object will be saved in XML format in the project root directory. 
    /// <list type="bulleted">
    /// <item>
    /// <term> "PW\Mappings\Metadata.xml"</term>
    /// <description> Mapping between environment attributes and ProjectWise attributes</description>
    /// </item>
    /// <item>
    /// <term> "PW\Mappings\MetadataSet.xml"</term>
    /// <description> Mapping between document attributes and ProjectWise attributes</description>
    /// </item>
    /// </list>
    /// 
    /// </remarks>
    public class Mapping : NamedObjectSerialisable
    {
        public Mapping()
        {
            Map = new Dictionary<string, string>();
            SourcePropertyTypes = new Dictionary<string, string>();
            TargetPropertyTypes = new Dictionary<string, string>();
            SourceDisplayNames = new Dictionary<string, string>();
            TargetDisplayNames = new Dictionary<string, string>();

        }
        [Display(ResourceType = typeof(LocalizedString), Name = "From")]
        public string SourceUI
        {
            get
            {

                if (Type== MappingType.DocumentToEnvironment)
                {
                    return string.Format(LocalizedString.Mapping_SourceUI_Revit_Model___0__, Source);
                }
                if (Type == MappingType.ProjectToDocument)
                {
                    return string.Format(LocalizedString.Mapping_SourceUI_Project___0__, Source);
                }
                return Source;


            }
        }

        [Display(ResourceType = typeof(LocalizedString), Name = "To")]
        public string TargetUI
        {
            get
            {

                if (Type == MappingType.DocumentToEnvironment)
                {
                    return string.Format(LocalizedString.Mapping_TargetUI_Environment___0__, Target);
                }
                if (Type == MappingType.ProjectToDocument)
                {
                    return string.Format(LocalizedString.Mapping_SourceUI_Revit_Model___0__, Target);
                }
                return Target;
            }
        }

        /// <summary>
        /// String that identifies the source, which can be anything.
        /// </summary>
        [Browsable(false)]
        public string Source { get; set; }
        /// <summary>
        /// String that identifies the target, which can be anything.
        /// </summary>
        [Browsable(false)]
        public string Target { get; set; }
        
        /// <summary>
        /// Dictionary of key-value pairs containing property names on both sides (ProjectWise as key and document as value).
        /// If not null the dictionary must contain mappings for highest number of domain items per one item.
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, string> Map { get; set; }

        /// <summary>
        /// Type of the source property that correspond to the key in Map.
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, string> SourcePropertyTypes { get; set; }
        /// <summary>
        /// Type of the target property that correspond to the value in Map.
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, string> TargetPropertyTypes { get; set; }

        /// <summary>
        /// Display name of the source property that correspond to the key in Map.
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, string> SourceDisplayNames { get; set; }

        /// <summary>
        /// Display name of the target property that correspond to the value in Map.
        /// </summary>
        [Browsable(false)]
        public Dictionary<string, string> TargetDisplayNames { get; set; }

        public MappingType Type { get; set; }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            element.SetAttribute("Target", Target ?? "");

            element.SetAttribute("Source", Source ?? "");
            element.SetAttribute("Type", ((int)Type).ToString());
            foreach (KeyValuePair<string, string> pair in Map)
            {
                XmlElement ch = element.OwnerDocument.CreateElement("MapItem");
                element.AppendChild(ch);
                ch.SetAttribute("SourceAttr", pair.Key);
                ch.SetAttribute("TargetAttr", pair.Value);
                string st;
                if (SourcePropertyTypes.TryGetValue(pair.Key, out st))
                {
                    ch.SetAttribute("SourceType", st);
                }
                string tt;

                if (TargetPropertyTypes.TryGetValue(pair.Value, out tt))
                {
                    ch.SetAttribute("TargetType", tt);
                }

                string sd;
                if (SourceDisplayNames.TryGetValue(pair.Key, out sd))
                {
                    ch.SetAttribute("SourceDisplayName", sd);
                }
                string td;

                if (TargetDisplayNames.TryGetValue(pair.Value, out td))
                {
                    ch.SetAttribute("TargetDisplayName", td);
                }
            }
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            Target = element.Attributes["Target"].Value;
            Source = element.Attributes["Source"].Value;
            XmlAttribute att = element.Attributes["Type"];
            if (att != null)
                Type = (MappingType)int.Parse(att.Value);
            Map.Clear();
            SourcePropertyTypes.Clear();
            TargetPropertyTypes.Clear();
            SourceDisplayNames.Clear();
            TargetDisplayNames.Clear();
            foreach (XmlElement ch in element.SelectNodes("MapItem"))
            {
                if (ch.Attributes["Key"] != null)
                {
                    Map.Add(ch.Attributes["Key"].Value, ch.Attributes["Value"].Value);
                }
                else
                {

                    string pp = ch.Attributes["SourceAttr"].Value;
                    string rp = ch.Attributes["TargetAttr"].Value;


                    XmlAttribute s = ch.Attributes["SourceType"];
                    XmlAttribute t = ch.Attributes["TargetType"];

                    XmlAttribute s1 = ch.Attributes["SourceDisplayName"];
                    XmlAttribute t1 = ch.Attributes["TargetDisplayName"];


                    Map.Add(pp, rp);

                    if (s != null)
                    {
                        SourcePropertyTypes.Add(pp, s.Value);
                    }
                    if (t != null)
                    {
                        TargetPropertyTypes[rp] = t.Value;
                    }

                    if (s1 != null)
                    {
                        SourceDisplayNames.Add(pp, s1.Value);
                    }
                    if (t1 != null)
                    {
                        TargetDisplayNames[rp] = t1.Value;
                    }
                }
            }
        }
    }




}
