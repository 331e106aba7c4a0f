using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.Xml;

namespace PwdiProject
{
    /// <summary>
    /// Represents a project with persons, zones, mappings, locations, assets, levels, folders, components, component types, systems and project items.
    /// </summary>
    public class Project : NamedObjectSerialisable, IMovableChildFolders
    {
        /// <summary>
        /// Holds a naming extension.
        /// </summary>
        public const string Ext = ".PwdiProj";

        /// <summary>
        /// Gets the version.
        /// </summary>
        public const string Version = "0.95";

        internal List<Person> _Persons;

        internal List<ProjectAttributesSource> _ProjectAttributesSources;

        internal List<Zone> _Zones;

        internal List<Mapping> _Mappings;

        internal List<Location> _Locations;

        internal List<Asset> _Assets;

        internal List<Level> _Levels;

        internal List<ProjectFolder> _Folders;

        internal List<Component> _Components;

        internal List<ComponentType> _ComponentTypes;

        internal List<System> _Systems;

        internal List<ProjectItem> _ItemsFlat;

        private string _loadedVersion = null;

        /// <summary>
        /// Holds the model last id.
        /// </summary>
        private int _lastModelId = 1;

        /// <summary>
        /// Holds the last reference id.
        /// </summary>
        private ulong _lastRefId = 1;

        /// <summary>
        /// Initializes a new instance of the <see cref="Project"/> class.
        /// </summary>
        public Project()
        {
            this.ResetContent();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Project"/> class.
        /// </summary>
        /// <param name="path">The path.</param>
        public Project(string path)
        {
            this.ProjectPath = path;
            this.ResetContent();
        }

        /// <summary>
        /// Gets the project path.
        /// </summary>
        [Browsable(false)]
        [Display(ResourceType = typeof(LocalizedString), Name = "Location")]
        public string ProjectPath { get; private set; }

        /// <summary>
        /// Resets all properties to default.
        /// </summary>
        private void ResetContent()
        {
            this._Persons = new List<Person>();
            this._Zones = new List<Zone>();
            this._Locations = new List<Location>();
            this._Assets = new List<Asset>();
            this._Levels = new List<Level>();
            this._Folders = new List<ProjectFolder>();
            this._Components = new List<Component>();
            this._ComponentTypes = new List<ComponentType>();
            this._Systems = new List<System>();
            this._Mappings = new List<Mapping>();
            this._ItemsFlat = new List<ProjectItem>();
            this._ProjectAttributesSources = new List<ProjectAttributesSource>();
        }

        /// <summary>
        /// Gets or sets the name of the connect project.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "CONNECTProject", Order = 10)]
        public string ConnectProjectName { get; set; }

        /// <summary>
        /// Gets or sets the connect project id.
        /// </summary>
        [Browsable(false)]
        public string ConnectProjectId { get; set; }

        /// <summary>
        /// Gets a collection of persons.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Person> Persons => this._Persons;

        /// <summary>
        /// Gets a collection of project attributes sources.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<ProjectAttributesSource> ProjectAttributesSources => this._ProjectAttributesSources;

        /// <summary>
        /// Gets a collection of zones.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Zone> Zones => this._Zones;

        /// <summary>
        /// Gets a collection of mappings.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Mapping> Mappings => this._Mappings;

        /// <summary>
        /// Gets a collection of locations.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Location> Locations => this._Locations;

        /// <summary>
        /// Gets a collection of assets.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Asset> Assets => this._Assets;

        /// <summary>
        /// Gets a collection of folders.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<ProjectFolder> Folders => this._Folders;

        /// <summary>
        /// Gets a collection of component types.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<ComponentType> ComponentTypes => this._ComponentTypes;

        /// <summary>
        /// Gets a collection of systems.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<System> Systems => this._Systems;

        /// <summary>
        /// Gets a flat collection of project items.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<ProjectItem> ItemsFlat => this._ItemsFlat;

        /// <summary>
        /// Gets or sets a value indicating whether to update drawing attributes on open.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "UpdateattributesonOpen", Order = 20)]
        public bool UpdateDrawingAttributesOnOpen { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to update drawing attributes on publish.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "UpdateattributesonPublish", Order = 30)]
        public bool UpdateDrawingAttributesOnPublish { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to synchronize folders on project open.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "SynchronizeFoldersonProjectOpen", Order = 40)]
        public bool SynchronizeFoldersonProjectOpen { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether update project on open.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "UpdateProjectonopen", Order = 50)]
        public bool UpdateProjectOnOpen { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to use copy in stead symbolic link.
        /// </summary>
        [Display(ResourceType = typeof(LocalizedString), Name = "Usecopyinsteadsymboliclinks", Order = 60)]
        public bool UseCopyInsteadSymbolicLink { get; set; }

        /// <summary>
        /// Gets a value indicating whether to use symbol link in stead copy.
        /// </summary>
        [Browsable(false)]
        public bool UseSymbolicLinkInsteadCopy => !this.UseCopyInsteadSymbolicLink;

        /// <summary>
        /// Gets or sets the default pdf printer.
        /// </summary>
        [Browsable(true)]
        [Display(ResourceType = typeof(LocalizedString), Name = "DefaultPDFPrinter", Order = 70)]
        public string DefaultPdfPrinter { get; set; }

        [Browsable(false)]
        public string LoadedVersion => this._loadedVersion;

        /// <summary>
        /// Gets or sets a value indicating whether to use most recent links or prompt for the version when the model is opened.
        /// </summary>
        [Browsable(false)]
        public bool UseMostRecentLinks { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to use most recent links or prompt for the version when the model is opened.
        /// </summary>
        [Browsable(false)]
        public bool PromptForLinkVersionsToUseOnOpen { get; set; }

        /// <summary>
        /// Gets next model id.
        /// </summary>
        /// <returns>The next mode id.</returns>
        public int GetNextModelId()
        {
            return this._lastModelId++;
        }

        /// <summary>
        /// Gets the next reference id.
        /// </summary>
        /// <returns>The next reference id</returns>
        public ulong GetNextRefId()
        {
            return this._lastRefId++;
        }

        /// <summary>
        /// Adds the specified person.
        /// </summary>
        /// <param name="p">The person.</param>
        public void Add(Person p)
        {
            this._Persons.Add(p);
        }

        /// <summary>
        /// Adds the specified folder.
        /// </summary>
        /// <param name="f">The folder.</param>
        public void Add(ProjectFolder f)
        {
            this._Folders.Add(f);
        }

        /// <summary>
        /// Adds the specified zone.
        /// </summary>
        /// <param name="z">The zone.</param>
        public void Add(Zone z)
        {
            this._Zones.Add(z);
        }

        /// <summary>
        /// Adds the specified mapping.
        /// </summary>
        /// <param name="m">The mapping.</param>
        public void Add(Mapping m)
        {
            this._Mappings.Add(m);
        }

        /// <summary>
        /// Adds the specified location.
        /// </summary>
        /// <param name="l">The location.</param>
        public void Add(Location l)
        {
            this._Locations.Add(l);
        }

        /// <summary>
        /// Adds the specified asset.
        /// </summary>
        /// <param name="a">The asset.</param>
        public void Add(Asset a)
        {
            this._Assets.Add(a);
        }

        /// <summary>
        /// Adds the specified level.
        /// </summary>
        /// <param name="l">The level.</param>
        public void Add(Level l)
        {
            this._Levels.Add(l);
        }

        /// <summary>
        /// Adds the specified component.
        /// </summary>
        /// <param name="c">The component.</param>
        public void Add(Component c)
        {
            this._Components.Add(c);
        }

        /// <summary>
        /// Adds the specified component type.
        /// </summary>
        /// <param name="c">The component type.</param>
        public void Add(ComponentType c)
        {
            this._ComponentTypes.Add(c);
        }

        /// <summary>
        /// Adds the specified system.
        /// </summary>
        /// <param name="s">The system.</param>
        public void Add(System s)
        {
            this._Systems.Add(s);
        }

        /// <summary>
        /// Adds the specified item.
        /// </summary>
        /// <param name="itm">The item.</param>
        public void Add(ProjectItem itm)
        {
            itm.ModelId = this.GetNextModelId();
            this._ItemsFlat.Add(itm);
        }

        /// <summary>
        /// Adds the specified project attributes source.
        /// </summary>
        /// <param name="pas">The project attributes source.</param>
        public void Add(ProjectAttributesSource pas)
        {
            this._ProjectAttributesSources.Add(pas);
        }

        /// <summary>
        /// Removes the specified person.
        /// </summary>
        /// <param name="p">The person.</param>
        public void Remove(Person p)
        {
            this._Persons.Remove(p);
        }

        /// <summary>
        /// Removes the specified folder.
        /// </summary>
        /// <param name="f">The folder.</param>
        public void Remove(ProjectFolder f)
        {
            this._Folders.Remove(f);
        }

        /// <summary>
        /// Removes the specified zone.
        /// </summary>
        /// <param name="z">The zone.</param>
        public void Remove(Zone z)
        {
            this._Zones.Remove(z);
        }

        /// <summary>
        /// Removes the specified mapping.
        /// </summary>
        /// <param name="m">The mapping.</param>
        public void Remove(Mapping m)
        {
            this._Mappings.Remove(m);
        }

        /// <summary>
        /// Removes the specified location.
        /// </summary>
        /// <param name="l">The location.</param>
        public void Remove(Location l)
        {
            this._Locations.Remove(l);
        }

        /// <summary>
        /// Removes the specifeid asset.
        /// </summary>
        /// <param name="a">The asset.</param>
        public void Remove(Asset a)
        {
            this._Assets.Remove(a);
        }

        /// <summary>
        /// Removes the specified level.
        /// </summary>
        /// <param name="l">The level.</param>
        public void Remove(Level l)
        {
            this._Levels.Remove(l);
        }

        /// <summary>
        /// Removes the specified component.
        /// </summary>
        /// <param name="c">The component.</param>
        public void Remove(Component c)
        {
            this._Components.Remove(c);
        }

        /// <summary>
        /// Removes the specified component type.
        /// </summary>
        /// <param name="c">The component type.</param>
        public void Remove(ComponentType c)
        {
            this._ComponentTypes.Remove(c);
        }

        /// <summary>
        /// Removes the specified system.
        /// </summary>
        /// <param name="s">The system.</param>
        public void Remove(System s)
        {
            this._Systems.Remove(s);
        }

        /// <summary>
        /// Removes the specififed item.
        /// </summary>
        /// <param name="itm">The item.</param>
        public void Remove(ProjectItem itm)
        {
            this._ItemsFlat.Remove(itm);
        }

        /// <summary>
        /// Removes the specfied project attributes source.
        /// </summary>
        /// <param name="pas">The project attributes source.</param>
        public void Remove(ProjectAttributesSource pas)
        {
            this._ProjectAttributesSources.Remove(pas);
        }

        /// <summary>
        /// Serializes the project to the specified element.
        /// </summary>
        /// <param name="element">The element.</param>
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);

            if (this._Folders != null)
            {
                SerialisationUtils.AppendCollectionIntoRoot(element, this._Folders, "Folder");
            }

            element.SetAttribute("ConnectProjectId", this.ConnectProjectId ?? string.Empty);
            element.SetAttribute("LastModelId", this._lastModelId.ToString());
            element.SetAttribute("LastRefId", this._lastRefId.ToString());
            element.SetAttribute("ProjectName", this.Name);
            element.SetAttribute("UpdateDrawingAttributesOnOpen", SerialisationUtils.ToNumString(this.UpdateDrawingAttributesOnOpen));
            element.SetAttribute("UpdateDrawingAttributesOnPublish", SerialisationUtils.ToNumString(this.UpdateDrawingAttributesOnPublish));
            element.SetAttribute("SynchronizeFoldersonProjectOpen", SerialisationUtils.ToNumString(this.SynchronizeFoldersonProjectOpen));
            element.SetAttribute("UpdateProjectOnOpen", SerialisationUtils.ToNumString(this.UpdateProjectOnOpen));
            element.SetAttribute("DefaultPdfPrinter", this.DefaultPdfPrinter);
            element.SetAttribute("ConnectProjectName", this.ConnectProjectName);
            element.SetAttribute("Version", Version);
            element.SetAttribute("UseCopyInsteadSymbolicLink", SerialisationUtils.ToNumString(this.UseCopyInsteadSymbolicLink));
            element.SetAttribute("UseMostRecentLinks", SerialisationUtils.ToNumString(this.UseMostRecentLinks));
            element.SetAttribute("PromptForLinkVersionsToUseOnOpen", SerialisationUtils.ToNumString(this.PromptForLinkVersionsToUseOnOpen));
        }

        /// <summary>
        /// Initializes project form the specified element.
        /// </summary>
        /// <param name="element">The element.</param>
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            this.ConnectProjectId = element.Attributes["ConnectProjectId"].Value;
            this.Name = element.Attributes["ProjectName"].Value;

            XmlAttribute versionAttribute = element.Attributes["Version"];
            if (versionAttribute != null)
            {
                this._loadedVersion = versionAttribute.Value;
            }

            this._Folders = SerialisationUtils.GetObjects<ProjectFolder>(element, "Folder");
            this._lastModelId = int.Parse(element.Attributes["LastModelId"].Value);
            this._lastRefId = ulong.Parse(element.Attributes["LastRefId"].Value);
            this.UpdateDrawingAttributesOnOpen = SerialisationUtils.ToNumBool(element.Attributes["UpdateDrawingAttributesOnOpen"].Value);
            this.UpdateDrawingAttributesOnPublish = SerialisationUtils.ToNumBool(element.Attributes["UpdateDrawingAttributesOnPublish"].Value);

            XmlAttribute syncOnOpen = element.Attributes["SynchronizeFoldersonProjectOpen"];
            if (syncOnOpen != null)
            {
                this.SynchronizeFoldersonProjectOpen = SerialisationUtils.ToNumBool(syncOnOpen.Value);
            }

            XmlAttribute attribute = element.Attributes["UpdateProjectOnOpen"];
            if (attribute != null)
            {
                this.UpdateProjectOnOpen = SerialisationUtils.ToNumBool(attribute.Value);
            }

            XmlAttribute defaultPdfPrinter = element.Attributes["DefaultPdfPrinter"];
            if (defaultPdfPrinter != null)
            {
                this.DefaultPdfPrinter = defaultPdfPrinter.Value;
            }

            XmlAttribute connectProjectName = element.Attributes["ConnectProjectName"];
            if (connectProjectName != null)
            {
                this.ConnectProjectName = connectProjectName.Value;
            }

            XmlAttribute copyAttribute = element.Attributes["UseCopyInsteadSymbolicLink"];
            if (copyAttribute != null)
            {
                this.UseCopyInsteadSymbolicLink = SerialisationUtils.ToNumBool(copyAttribute.Value);
            }

            XmlAttribute mostRecentAttribute = element.Attributes["UseMostRecentLinks"];
            if (mostRecentAttribute != null)
            {
                this.UseMostRecentLinks = SerialisationUtils.ToNumBool(mostRecentAttribute.Value);
            }
            else
            {
                this.UseMostRecentLinks = true;
            }

            XmlAttribute promptForLinkVersionAttribute = element.Attributes["PromptForLinkVersionsToUseOnOpen"];
            if (promptForLinkVersionAttribute != null)
            {
                this.PromptForLinkVersionsToUseOnOpen = SerialisationUtils.ToNumBool(promptForLinkVersionAttribute.Value);
            }
            else
            {
                this.PromptForLinkVersionsToUseOnOpen = false;
            }
        }

        /// <summary>
        /// Gets item by odma id.
        /// </summary>
        /// <param name="odmaid">The odma id.</param>
        /// <returns>The project item, a project item</returns>
        public ProjectItem GetItemByOdmaid(string odmaid)
        {
            return this._ItemsFlat.FirstOrDefault(itm => itm.Document != null && itm.Document.RepositoryId == odmaid);
        }

        /// <summary>
        /// Gets item by path.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <returns>The item, a project item.</returns>
        public ProjectItem GetItemByPath(string path)
        {
            path = path.ToLower();
            return this._ItemsFlat.FirstOrDefault(itm => itm.Document != null && itm.Document.RepositoryPath.ToLower() == path);
        }

        /// <summary>
        /// Gets the item by path and folder.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="folderRole">The folder Role.</param>
        /// <returns>The item, a project item</returns>
        public ProjectItem GetItemByPathAndFolder(string path, FolderRole folderRole)
        {
            path = path.ToLower();
            return this._ItemsFlat.FirstOrDefault(itm => itm.Document != null && itm.ParentFolder != null && itm.ParentFolder.FolderRole == folderRole && itm.Document.RepositoryPath.ToLower() == path);
        }

        /// <summary>
        /// Gets folder by odma id.
        /// </summary>
        /// <param name="odmaid">The odma id.</param>
        /// <returns>The folder, a project folder.</returns>
        public ProjectFolder GetFolderByOdmaid(string odmaid)
        {
            foreach (var f in this.Folders)
            {
                var res = f.GetFolderByOdmaid(odmaid);
                if (res != null)
                {
                    return res;
                }
            }

            return null;
        }

        /// <summary>
        /// Gets folder by path.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <returns>The project folder.</returns>
        public ProjectFolder GetFolderByPath(string path)
        {
            foreach (var f in this.Folders)
            {
                var res = f.GetFolderByPath(path);
                if (res != null)
                {
                    return res;
                }
            }

            return null;
        }

        /// <summary>
        /// Gets all folders.
        /// </summary>
        /// <returns>The applicable folders, a list of project folders.</returns>
        public List<ProjectFolder> GetAllFolders()
        {
            List<ProjectFolder> result = new List<ProjectFolder>();
            foreach (var f in this.Folders)
            {
                result.Add(f);
                f.CollectChildren(result);
            }

            return result;
        }

        /// <summary>
        /// Collects components.
        /// </summary>
        /// <returns>The components.</returns>
        public List<Component> CollectComponents()
        {
            List<Component> result = new List<Component>();
            foreach (System s in this.Systems)
            {
                result.AddRange(s.Components);
            }

            return result;
        }

        /// <summary>
        /// Saves this project.
        /// </summary>
        /// <returns>Returns true, a bool status indicator</returns>
        public bool Save()
        {
            this.Pack(this.ProjectPath);
            return true;
        }

        /// <summary>
        /// Saves the project as a copy placed at the specified path.
        /// </summary>
        /// <param name="anotherPath">The path.</param>
        /// <returns>Returns true, a bool status indicator</returns>
        public bool SaveAs(string anotherPath)
        {
            this.Pack(anotherPath);
            return true;
        }

        /// <summary>
        /// Saves this project as the specified stream.
        /// </summary>
        /// <param name="stream">The stream.</param>
        /// <returns>Returns true, a bool status indicator.</returns>
        public bool SaveAs(Stream stream)
        {
            this.Pack(stream);
            return true;
        }

        /// <summary>
        /// Loads this project.
        /// </summary>
        /// <returns>The presence, a dictionary property.</returns>
        public Dictionary<Guid, NamedObject> Load()
        {
            using (FileStream stream = File.OpenRead(this.ProjectPath))
            {
                return this.Unpack(stream);
            }
        }

        /// <summary>
        /// Loads this project from the specified steam.
        /// </summary>
        /// <param name="stream">The stream.</param>
        /// <returns>The presence, a dictionary of guid and named object</returns>
        public Dictionary<Guid, NamedObject> Load(Stream stream)
        {
            stream.Seek(0, SeekOrigin.Begin);
            return this.Unpack(stream);
        }

        /// <summary>
        /// Builds up this project from the package stream.
        /// </summary>
        /// <param name="packageStream">The stream.</param>
        /// <returns>The presence, a dictionary property.</returns>
        private Dictionary<Guid, NamedObject> Unpack(Stream packageStream)
        {
            this.ResetContent();
            Dictionary<Guid, NamedObject> objects = new Dictionary<Guid, NamedObject>();

            using (Package package = Package.Open(packageStream))
            {
                foreach (PackagePart part in package.GetParts())
                {
                    string urlPart = SerialisationUtils.EncodeURL(part.Uri.ToString());

                    string folderName = Path.GetDirectoryName(urlPart).Replace("\\", string.Empty).Replace("/", string.Empty);

                    using (Stream stream = part.GetStream(FileMode.Open, FileAccess.Read))
                    {
                        switch (folderName)
                        {
                            case "":
                                SerialisationUtils.LoadObject<Project>(stream, this);
                                break;
                            case "Zone":
                                List<Zone> zones = SerialisationUtils.GetObjects<Zone>(stream, "Zone");
                                this._Zones.AddRange(zones);
                                zones.ForEach(it => objects.Add(it.Id, it));
                                break;
                            case "Mappings":
                                Mapping m = SerialisationUtils.GetObject<Mapping>(stream);
                                this._Mappings.Add(m);
                                objects.Add(m.Id, m);
                                break;
                            case "Location":
                                List<Location> locations = SerialisationUtils.GetObjects<Location>(stream, "Location");
                                this._Locations.AddRange(locations);
                                locations.ForEach(it => objects.Add(it.Id, it));
                                break;
                            case "Assets":
                                Asset a = SerialisationUtils.GetObject<Asset>(stream);
                                this._Assets.Add(a);
                                objects.Add(a.Id, a);
                                break;
                            case "Level":
                                List<Level> levels = SerialisationUtils.GetObjects<Level>(stream, "Level");
                                this._Levels.AddRange(levels);
                                levels.ForEach(it => objects.Add(it.Id, it));
                                break;
                            case "Component":
                                List<Component> c = SerialisationUtils.GetObjects<Component>(stream, "Component");
                                this._Components.AddRange(c);
                                c.ForEach(it => objects.Add(it.Id, it));
                                break;
                            case "ComponentType":
                                List<ComponentType> ct = SerialisationUtils.GetObjects<ComponentType>(stream, "ComponentType");
                                this._ComponentTypes.AddRange(ct);
                                ct.ForEach(it => objects.Add(it.Id, it));
                                break;
                            case "Systems":
                                System s = SerialisationUtils.GetObject<System>(stream);
                                this._Systems.Add(s);
                                objects.Add(s.Id, s);
                                break;
                            case "Item":
                                List<ProjectItem> items = SerialisationUtils.GetObjects<ProjectItem>(stream, "Item");
                                this._ItemsFlat.AddRange(items);
                                items.ForEach(pi => objects.Add(pi.Id, pi));
                                break;
                            case "Person":
                                List<Person> p = SerialisationUtils.GetObjects<Person>(stream, "Person");
                                this._Persons.AddRange(p);
                                p.ForEach(pi => objects.Add(pi.Id, pi));
                                break;
                            case "ProjectAttributesSource":
                                List<ProjectAttributesSource> atts = SerialisationUtils.GetObjects<ProjectAttributesSource>(stream, "ProjectAttributesSource");
                                this._ProjectAttributesSources.AddRange(atts);
                                atts.ForEach(att => objects.Add(att.Id, att));
                                break;
                        }
                    }
                }
            }

            // initialize references
            this._Persons.ForEach(m => m.InitReferences(objects));
            this._Zones.ForEach(m => m.InitReferences(objects));
            this._Mappings.ForEach(m => m.InitReferences(objects));
            this._Locations.ForEach(m => m.InitReferences(objects));
            this._Assets.ForEach(m => m.InitReferences(objects));
            this._Levels.ForEach(m => m.InitReferences(objects));
            this._ComponentTypes.ForEach(m => m.InitReferences(objects));
            this._Components.ForEach(m => m.InitReferences(objects));
            this._Systems.ForEach(m => m.InitReferences(objects));
            this._ItemsFlat.ForEach(m => m.InitReferences(objects));
            this._Folders.ForEach(f => this.InitFolderRefs(f, objects));
            this._Folders.ForEach(f => f.Project = this);
            objects.Add(this.Id, this);
            return objects;
        }

        /// <summary>
        /// Initializes the folder refs.
        /// </summary>
        /// <param name="f">The folder.</param>
        /// <param name="objects">The objects.</param>
        private void InitFolderRefs(ProjectFolder f, Dictionary<Guid, NamedObject> objects)
        {
            f.InitReferences(objects);
            objects.Add(f.Id, f);
            foreach (var child in f.Folders)
            {
                this.InitFolderRefs(child, objects);
            }
        }

        /// <summary>
        /// Packs the project to ther package with the specified package name.
        /// </summary>
        /// <param name="packageName">The package name.</param>
        private void Pack(string packageName)
        {
            if (File.Exists(packageName))
            {
                File.SetAttributes(packageName, File.GetAttributes(packageName) & ~FileAttributes.ReadOnly);
                File.Delete(packageName);
            }

            using (FileStream stream = File.Open(packageName, FileMode.CreateNew))
            {
                this.Pack(stream);
            }
        }

        /// <summary>
        /// Packs the project to the specified stream.
        /// </summary>
        /// <param name="stream">The stream.</param>
        private void Pack(Stream stream)
        {
            stream.Seek(0, SeekOrigin.Begin);

            using (Package package = Package.Open(stream, FileMode.CreateNew))
            {
                SerialisationUtils.AddObject(package, string.Empty, this, "project.xml");
                SerialisationUtils.AddCollectionAsSingleStream(package, "Zone", this._Zones);
                SerialisationUtils.AddCollection(package, "Mappings", this._Mappings);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Location", this._Locations);
                SerialisationUtils.AddCollection(package, "Assets", this._Assets);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Level", this._Levels);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Component", this._Components);
                SerialisationUtils.AddCollectionAsSingleStream(package, "ComponentType", this._ComponentTypes);
                SerialisationUtils.AddCollection(package, "Systems", this._Systems);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Item", this._ItemsFlat);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Person", this._Persons);
                SerialisationUtils.AddCollectionAsSingleStream(package, "ProjectAttributesSource", this._ProjectAttributesSources);
            }
        }

        /// <summary>
        /// Gets a value indicating whether children foldiers can be moved.
        /// </summary>
        [Browsable(false)]
        public bool CanMoveChlidFolders => true;

        /// <summary>
        /// Moves the chld folder from to the destination.
        /// </summary>
        /// <param name="child">The child.</param>
        /// <param name="destination">The destination.</param>
        /// <returns>Returns true, a bool status indicator.</returns>
        public bool MoveChlidFolderBefore(ProjectFolder child, ProjectFolder destination)
        {
            if (destination != null)
            {
                var childFolder = this._Folders.FirstOrDefault(f => f.Id == child.Id);
                var destFolder = this._Folders.FirstOrDefault(f => f.Id == destination.Id);
                if (childFolder == null || destFolder == null)
                {
                    return false;
                }

                int i = this._Folders.IndexOf(destFolder);
                if (-1 == i)
                {
                    return false;
                }

                this._Folders.Remove(childFolder);
                i = this._Folders.IndexOf(destFolder);
                this._Folders.Insert(i + 1, childFolder);
                return true;
            }
            else
            {
                var childFolder = this._Folders.FirstOrDefault(f => f.Id == child.Id);
                if (childFolder == null)
                {
                    return false;
                }

                this._Folders.Remove(childFolder);
                this._Folders.Insert(0, childFolder);
                return true;
            }
        }
    }
}
