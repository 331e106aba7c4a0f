/*
 * Keeps a project's contents in separate lists and saves and loads them as a System.IO.Packaging
 * package. Pack writes project.xml, which holds the settings and the folder tree, and then writes
 * each collection as a part, either as one stream or as one part per object. Unpack clears the
 * lists, dispatches each part by the name of its directory, and records every loaded object in a
 * dictionary keyed by Guid. Only after every part has been read does it call InitReferences, so
 * that cross-references between parts can resolve. Model and reference ids come from counters that
 * are saved with the project.
 */
using System;
using System.IO;
using System.IO.Packaging;
using System.ComponentModel;
using System.Collections.Generic;
using System.Xml;
using System.Linq;
using System.ComponentModel.DataAnnotations;
using PwdiProject;
namespace PwdiProject
{
    /// <summary>
    /// Acts as the root of the project graph and as the owner of the top-level folders, whose order
    /// it can change through MoveChlidFolderBefore.
    /// </summary>
    public class Project : NamedObjectSerialisable, IMovableChildFolders
    {
        /// <summary>
        /// File extension for saved project packages.
        /// </summary>
        public const string Ext = ".PwdiProj";
        /// <summary>
        /// Written into every project.xml that is saved; the value read back from a file goes into
        /// LoadedVersion instead, so saving an older file stamps it with this value.
        /// </summary>
        public const string Version = "0.95";

        /// <summary>
        /// Next model id to hand out; GetNextModelId returns it and then increments it, and the
        /// value is saved as LastModelId.
        /// </summary>
        int _lastModelId = 1;
        /// <summary>
        /// Next reference id, handled the same way as the model id counter and saved as LastRefId.
        /// </summary>
        ulong _lastRefId = 1;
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
        /// <summary>
        /// Every project item in one list, whatever folder it sits in; the item lookups search this
        /// list.
        /// </summary>
        internal List<ProjectItem> _ItemsFlat;
        /// <summary>
        /// Set only when a loaded project.xml has a Version attribute.
        /// </summary>
        string _loadedVersion;

        /// <summary>
        /// Leaves ProjectPath null, so this instance must use SaveAs and Load(Stream) rather than
        /// Save and Load().
        /// </summary>
        public Project() { ResetContent(); }

        public Project(string path)
        {
            ProjectPath = path;
            ResetContent();
        }

        [Browsable(false), Display(ResourceType = typeof(LocalizedString), Name = "Location")]
        public string ProjectPath { get; private set; }

        /// <summary>
        /// Replaces all twelve lists with new empty ones, but leaves the id counters and settings
        /// untouched; Unpack calls it first so a reload does not append to the previous contents.
        /// </summary>
        void ResetContent()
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

        [Display(ResourceType = typeof(LocalizedString), Name = "CONNECTProject", Order = 10)]
        public string ConnectProjectName { get; set; }

        [Browsable(false)]
        public string ConnectProjectId { get; set; }

        /// <summary>
        /// These getters return the underlying List itself rather than a copy, so calling Add or
        /// Remove while enumerating one of them makes the enumeration throw
        /// InvalidOperationException.
        /// </summary>
        [Browsable(false)]
        public IEnumerable<Person> Persons { get { return this._Persons; } }
        [Browsable(false)]
        public IEnumerable<ProjectAttributesSource> ProjectAttributesSources { get { return this._ProjectAttributesSources; } }
        [Browsable(false)]
        public IEnumerable<Zone> Zones { get { return this._Zones; } }
        [Browsable(false)]
        public IEnumerable<Mapping> Mappings { get { return this._Mappings; } }
        [Browsable(false)]
        public IEnumerable<Location> Locations { get { return this._Locations; } }
        [Browsable(false)]
        public IEnumerable<Asset> Assets { get { return this._Assets; } }
        [Browsable(false)]
        public IEnumerable<ProjectFolder> Folders { get { return this._Folders; } }
        [Browsable(false)]
        public IEnumerable<ComponentType> ComponentTypes { get { return this._ComponentTypes; } }
        [Browsable(false)]
        public IEnumerable<System> Systems { get { return this._Systems; } }
        [Browsable(false)]
        public IEnumerable<ProjectItem> ItemsFlat { get { return this._ItemsFlat; } }

        [Display(ResourceType = typeof(LocalizedString), Name = "UpdateattributesonOpen", Order = 20)]
        public bool UpdateDrawingAttributesOnOpen { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "UpdateattributesonETransmit", Order = 30)]
        public bool UpdateDrawingAttributesOnPublish { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "SynchronizeFoldersonProjectOpen", Order = 40)]
        public bool SynchronizeFoldersonProjectOpen { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "UpdateProjectonopen", Order = 50)]
        public bool UpdateProjectOnOpen { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Usecopyinsteadsymboliclinks", Order = 60)]
        public bool UseCopyInsteadSymbolicLink { get; set; }

        /// <summary>
        /// Derived from UseCopyInsteadSymbolicLink and not stored or serialised on its own.
        /// </summary>
        [Browsable(false)]
        public bool UseSymbolicLinkInsteadCopy { get { return !UseCopyInsteadSymbolicLink; } }

        [Display(ResourceType = typeof(LocalizedString), Name = "DefaultPDFPrinter", Order = 70)]
        [Browsable(true)]
        public string DefaultPdfPrinter { get; set; }

        /// <summary>
        /// Null until a load finds a Version attribute; a later load without that attribute keeps
        /// the earlier value.
        /// </summary>
        [Browsable(false)]
        public string LoadedVersion
        {
            get { return _loadedVersion; }
        }

        [Browsable(false)]
        public bool UseMostRecentLinks { get; set; }

        [Browsable(false)]
        public bool PromptForLinkVersionsToUseOnOpen { get; set; }
        /// <summary>
        /// Post-increment: on a new project the calls return 1, then 2, and so on.
        /// </summary>
        public int GetNextModelId() { return _lastModelId++; }
        public ulong GetNextRefId() { return _lastRefId++; }

        /// <summary>
        /// These overloads append with no check for null or for duplicates; a duplicate Id that is
        /// saved makes Unpack's dictionary insert throw when the project is reloaded.
        /// </summary>
        public void Add(Person p) { _Persons.Add(p); }
        public void Add(ProjectFolder f) { _Folders.Add(f); }
        public void Add(Zone z) { _Zones.Add(z); }
        public void Add(Mapping m) { _Mappings.Add(m); }
        public void Add(Location l) { _Locations.Add(l); }
        public void Add(Asset a) { _Assets.Add(a); }
        public void Add(Level l) { _Levels.Add(l); }
        public void Add(Component c) { this._Components.Add(c); }
        public void Add(ComponentType c) { this._ComponentTypes.Add(c); }
        public void Add(System s) { this._Systems.Add(s); }
        /// <summary>
        /// The only Add that changes its argument: it stamps a fresh ModelId, so an item added
        /// after loading LastModelId=7 gets 7 and the counter moves to 8.
        /// </summary>
        public void Add(ProjectItem itm) { itm.ModelId = GetNextModelId(); _ItemsFlat.Add(itm); }
        public void Add(ProjectAttributesSource pas) { _ProjectAttributesSources.Add(pas); }

        /// <summary>
        /// List.Remove removes only the first equal entry, does nothing if the object is absent,
        /// and leaves references held by other objects alone.
        /// </summary>
        public void Remove(Person p) { _Persons.Remove(p); }
        public void Remove(ProjectFolder f) { _Folders.Remove(f); }
        public void Remove(Zone z) { _Zones.Remove(z); }
        public void Remove(Mapping m) { _Mappings.Remove(m); }
        public void Remove(Location l) { _Locations.Remove(l); }
        public void Remove(Asset a) { _Assets.Remove(a); }
        public void Remove(Level l) { _Levels.Remove(l); }
        public void Remove(Component c) { this._Components.Remove(c); }
        public void Remove(ComponentType c) { this._ComponentTypes.Remove(c); }
        public void Remove(System s) { this._Systems.Remove(s); }
        public void Remove(ProjectItem itm) { _ItemsFlat.Remove(itm); }
        public void Remove(ProjectAttributesSource pas) { this._ProjectAttributesSources.Remove(pas); }

        /// <summary>
        /// Writes the settings as attributes and the folders as child elements; the other
        /// collections are not written here because Pack stores them as separate parts.
        /// </summary>
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            // Folders live inside project.xml rather than in a part of their own, which is why
            // Unpack reaches them only through the root part.
            if (_Folders != null) SerialisationUtils.AppendCollectionIntoRoot(element, _Folders, "Folder");
            element.SetAttribute("ConnectProjectId", ConnectProjectId ?? "");
            // The counters are saved so that ids keep counting from where they stopped after a
            // reload and are not issued again.
            element.SetAttribute("LastModelId", _lastModelId.ToString());
            element.SetAttribute("LastRefId", _lastRefId.ToString());
            element.SetAttribute("ProjectName", Name);
            // Booleans go through ToNumString, and FromXmlElement reads them back with ToNumBool.
            element.SetAttribute("UpdateDrawingAttributesOnOpen", SerialisationUtils.ToNumString(UpdateDrawingAttributesOnOpen));
            element.SetAttribute("UpdateDrawingAttributesOnPublish", SerialisationUtils.ToNumString(UpdateDrawingAttributesOnPublish));
            element.SetAttribute("SynchronizeFoldersonProjectOpen", SerialisationUtils.ToNumString(SynchronizeFoldersonProjectOpen));
            element.SetAttribute("UpdateProjectOnOpen", SerialisationUtils.ToNumString(UpdateProjectOnOpen));
            element.SetAttribute("DefaultPdfPrinter", DefaultPdfPrinter);
            element.SetAttribute("ConnectProjectName", ConnectProjectName);
            element.SetAttribute("Version", Version);
            element.SetAttribute("UseCopyInsteadSymbolicLink", SerialisationUtils.ToNumString(UseCopyInsteadSymbolicLink));
            element.SetAttribute("UseMostRecentLinks", SerialisationUtils.ToNumString(UseMostRecentLinks));
            element.SetAttribute("PromptForLinkVersionsToUseOnOpen", SerialisationUtils.ToNumString(PromptForLinkVersionsToUseOnOpen));
        }

        /// <summary>
        /// The treatment of missing attributes differs per setting: some are reset to "", 0 or
        /// false, some keep their current value, and UseMostRecentLinks falls back to true.
        /// </summary>
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            var cpidAttr = element.Attributes["ConnectProjectId"];
            ConnectProjectId = cpidAttr != null ? cpidAttr.Value : "";
            var pnAttr = element.Attributes["ProjectName"];
            Name = pnAttr != null ? pnAttr.Value : "";
            var verAttr = element.Attributes["Version"];
            if (verAttr != null) _loadedVersion = verAttr.Value;
            // Replaces the folder list outright with the folders read from the element.
            _Folders = SerialisationUtils.GetObjects<ProjectFolder>(element, "Folder");

            var modidAttr = element.Attributes["LastModelId"];
            // A missing attribute gives 0, so the next model id is 0, whereas a new project starts
            // at 1; text that is not a number throws FormatException.
            _lastModelId = modidAttr != null ? Int32.Parse(modidAttr.Value) : 0;

            var modrefAttr = element.Attributes["LastRefId"];
            // Same rule as LastModelId, parsed as an unsigned 64-bit value.
            _lastRefId = (ulong)(modrefAttr != null ? ulong.Parse(modrefAttr.Value) : 0);

            var drAtOp = element.Attributes["UpdateDrawingAttributesOnOpen"];
            UpdateDrawingAttributesOnOpen = drAtOp != null ? SerialisationUtils.ToNumBool(drAtOp.Value) : false;

            var drAtPub = element.Attributes["UpdateDrawingAttributesOnPublish"];
            UpdateDrawingAttributesOnPublish = drAtPub != null ? SerialisationUtils.ToNumBool(drAtPub.Value) : false;

            var synfAtOp = element.Attributes["SynchronizeFoldersonProjectOpen"];
            // With no else branch, a missing attribute keeps whatever value this instance already
            // held, which is false on a new Project.
            if (synfAtOp != null) SynchronizeFoldersonProjectOpen = SerialisationUtils.ToNumBool(synfAtOp.Value);

            var UpdProjOp = element.Attributes["UpdateProjectOnOpen"];
            if (UpdProjOp != null) UpdateProjectOnOpen = SerialisationUtils.ToNumBool(UpdProjOp.Value);

            var defaultPdfPrinter = element.Attributes["DefaultPdfPrinter"];
            if (defaultPdfPrinter != null) DefaultPdfPrinter = defaultPdfPrinter.Value;

            var cpName = element.Attributes["ConnectProjectName"];
            if (cpName != null) ConnectProjectName = cpName.Value;

            var usecopy = element.Attributes["UseCopyInsteadSymbolicLink"];
            if (usecopy != null) UseCopyInsteadSymbolicLink = SerialisationUtils.ToNumBool(usecopy.Value);

            var mostrec = element.Attributes["UseMostRecentLinks"];
            // Files without this attribute are treated as using the most recent links.
            if (mostrec != null) UseMostRecentLinks = SerialisationUtils.ToNumBool(mostrec.Value);
            else UseMostRecentLinks = true;

            var promptForMostRecent = element.Attributes["PromptForLinkVersionsToUseOnOpen"];
            if (promptForMostRecent != null) PromptForLinkVersionsToUseOnOpen = SerialisationUtils.ToNumBool(promptForMostRecent.Value);
            else PromptForLinkVersionsToUseOnOpen = false;
        }

        /// <summary>
        /// Linear search over the flat item list that skips items without a Document and compares
        /// RepositoryId with case-sensitive ==; returns the first match, or null if there is none.
        /// </summary>
        public ProjectItem GetItemByOdmaid(string odmaid)
        {
            return _ItemsFlat.FirstOrDefault((itm) => itm.Document != null && itm.Document.RepositoryId == odmaid);
        }
        /// <summary>
        /// Encuentra un item de proyecto por su path
        /// </summary>
        /// <param name="path">path del asset</param>
        /// <returns>Item de proyecto o null si no lo encuentra</returns>
        /// <remarks>
        /// Case insensitive
        /// </remarks>
        public ProjectItem GetItemByPath(string path)
        {
            // Both sides are lowered with the current culture, so the comparison ignores case; a
            // null path throws before the search starts.
            path = path.ToLower();
            return _ItemsFlat.FirstOrDefault((itm) => itm.Document != null && itm.Document.RepositoryPath.ToLower() == path);
        }
        /// <summary>
        /// Encuentra un item de proyecto por su path y el rol de su carpeta
        /// </summary>
        /// <param name="path">path del asset</param>
        /// <param name="folderRole">rol de la carpeta que contiene el item</param>
        /// <returns>Item de proyecto o null si no lo encuentra</returns>
        /// <remarks>
        /// Case insensitive
        /// </remarks>
        public ProjectItem GetItemByPathAndFolder(string path, FolderRole folderRole)
        {
            path = path.ToLower();
            // Like GetItemByPath, but it also skips items that have no parent folder or whose
            // folder role differs from the one given.
            return _ItemsFlat.FirstOrDefault((itm) => itm.Document != null && itm.ParentFolder != null && itm.ParentFolder.FolderRole == folderRole
                                                && itm.Document.RepositoryPath.ToLower() == path);
        }
        /// <summary>
        /// Tries each top-level folder in order, lets it search its own subtree, and returns the
        /// first hit.
        /// </summary>
        public ProjectFolder GetFolderByOdmaid(string odmaid)
        {
            foreach (var d in Folders)
            {
                var f = d.GetFolderByOdmaid(odmaid);
                if (f != null) return f;
            }
            return null;
        }

        public ProjectFolder GetFolderByPath(string path)
        {
            foreach (var d in Folders)
            {
                var f = d.GetFolderByPath(path);
                if (f != null) return f;
            }
            return null;
        }

        /// <summary>
        /// Lists each top-level folder followed by whatever CollectChildren adds for it, so every
        /// subtree comes out directly after its root.
        /// </summary>
        public List<ProjectFolder> GetAllFolders()
        {
            var list = new List<ProjectFolder>();
            foreach (var d in Folders)
            {
                list.Add(d);
                d.CollectChildren(list, null);
            }
            return list;
        }
        /// <summary>
        /// Gathers the components reachable through Systems, not the _Components list, so a
        /// component that belongs to no system is left out.
        /// </summary>
        public List<Component> CollectComponents()
        {
            var comps = new List<Component>();
            foreach (var sys in this.Systems)
                comps.AddRange(sys.Components);
            return comps;
        }
        #region Packaging

        /// <summary>
        /// Always returns true; any failure in Pack reaches the caller as an exception instead of a
        /// false result.
        /// </summary>
        public bool Save()
        {
            Pack(this.ProjectPath);
            return true;
        }
        public bool SaveAs(string anotherPath)
        {
            Pack(anotherPath);
            return true;
        }
        public bool SaveAs(Stream stream)
        {
            Pack(stream);
            return true;
        }

        /// <summary>
        /// Opens the file read-only and disposes the stream once Unpack has finished.
        /// </summary>
        public Dictionary<Guid, NamedObject> Load()
        {
            using (var fs = File.OpenRead(ProjectPath))
                return Unpack(fs);
        }

        public Dictionary<Guid, NamedObject> Load(Stream stream)
        {
            // Rewinds first so that a stream just written by SaveAs(Stream) can be read from its
            // start; the stream must therefore support seeking.
            stream.Seek(0, SeekOrigin.Begin);
            return Unpack(stream);
        }

        /// <summary>
        /// The returned dictionary maps the Id of every loaded object, folder and the project
        /// itself to that object.
        /// </summary>
        Dictionary<Guid, NamedObject> Unpack(Stream packageStream)
        {
            ResetContent();
            var objects = new Dictionary<Guid, NamedObject>();
            using (Package package = Package.Open(packageStream))
            {
                foreach (var part in package.GetParts())
                {
                    // Derives the collection name from the directory of the part URI with slashes
                    // removed: a part under /Zone/ gives "Zone", and a part at the root gives "".
                    // A name that matches no case label skips the part.
                    var typeName = Path.GetDirectoryName(SerialisationUtils.EncodeURL(part.Uri.ToString()))
                                    .Replace(@"\", "").Replace(@"/", "");
                    using (var stream = part.GetStream(FileMode.Open, FileAccess.Read))
                        switch (typeName)
                        {
                            case "":
                                {
                                    // The root part is project.xml, which fills this instance's
                                    // settings and folder list.
                                    SerialisationUtils.LoadObject<Project>(stream, this);
                                    break;
                                }
                            case "Zone":
                                {
                                    // Collections packed as a single stream contain many elements
                                    // with the given tag; Mappings, Assets and Systems are instead
                                    // stored as one object per part.
                                    var z = SerialisationUtils.GetObjects<Zone>(stream, "Zone");
                                    this._Zones.AddRange(z);
                                    // Dictionary.Add throws on an Id that is already present from
                                    // any part, which stops the load with the lists only partly
                                    // filled.
                                    z.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "Mappings":
                                {
                                    var m = SerialisationUtils.GetObject<Mapping>(stream);
                                    this._Mappings.Add(m);
                                    objects.Add(m.Id, m);
                                    break;
                                }
                            case "Location":
                                {
                                    var l = SerialisationUtils.GetObjects<Location>(stream, "Location");
                                    this._Locations.AddRange(l);
                                    l.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "Assets":
                                {
                                    var a = SerialisationUtils.GetObject<Asset>(stream);
                                    this._Assets.Add(a);
                                    objects.Add(a.Id, a);
                                    break;
                                }
                            case "Level":
                                {
                                    var l = SerialisationUtils.GetObjects<Level>(stream, "Level");
                                    this._Levels.AddRange(l);
                                    l.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "Component":
                                {
                                    var l = SerialisationUtils.GetObjects<Component>(stream, "Component");
                                    this._Components.AddRange(l);
                                    l.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "ComponentType":
                                {
                                    var l = SerialisationUtils.GetObjects<ComponentType>(stream, "ComponentType");
                                    this._ComponentTypes.AddRange(l);
                                    l.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "Systems":
                                {
                                    var s = SerialisationUtils.GetObject<System>(stream);
                                    this._Systems.Add(s);
                                    objects.Add(s.Id, s);
                                    break;
                                }
                            case "Item":
                                {
                                    var l = SerialisationUtils.GetObjects<ProjectItem>(stream, "Item");
                                    this._ItemsFlat.AddRange(l);
                                    l.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "Person":
                                {
                                    var p = SerialisationUtils.GetObjects<Person>(stream, "Person");
                                    this._Persons.AddRange(p);
                                    p.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                            case "ProjectAttributesSource":
                                {
                                    var at = SerialisationUtils.GetObjects<ProjectAttributesSource>(stream, "ProjectAttributesSource");
                                    this._ProjectAttributesSources.AddRange(at);
                                    at.ForEach(it => objects.Add(it.Id, it));
                                    break;
                                }
                        }
                }
            }

            // Runs after every part has been read, so a reference to an object stored in a later
            // part can still be found.
            _Persons.ForEach(m => m.InitReferences(objects));
            _Zones.ForEach(m => m.InitReferences(objects));
            _Mappings.ForEach(m => m.InitReferences(objects));
            _Locations.ForEach(m => m.InitReferences(objects));
            _Assets.ForEach(m => m.InitReferences(objects));
            _Levels.ForEach(m => m.InitReferences(objects));
            _ComponentTypes.ForEach(m => m.InitReferences(objects));
            _Components.ForEach(m => m.InitReferences(objects));
            _Systems.ForEach((m) => m.InitReferences(objects));
            _ItemsFlat.ForEach((m) => m.InitReferences(objects));
            // Folders enter the dictionary only during this step, so the InitReferences calls
            // above cannot look up folders.
            _Folders.ForEach((f) => InitFolderRefs(f, objects));
            // Sets the owning project on the top-level folders only.
            _Folders.ForEach((f) => f.Project = this);

            // The project is added last, so none of the InitReferences calls above can find it in
            // the dictionary.
            objects.Add(this.Id, this);
            return objects;
        }

        /// <summary>
        /// Pre-order recursion: a folder resolves its references before it and its subfolders are
        /// added, so it can see its ancestors and the subtrees handled before it, but not itself or
        /// anything after it.
        /// </summary>
        void InitFolderRefs(ProjectFolder f, Dictionary<Guid, NamedObject> objects)
        {
            f.InitReferences(objects);
            objects.Add(f.Id, f);
            foreach (var fold in f.Folders)
            {
                InitFolderRefs(fold, objects);
            }
        }

        /// <summary>
        /// Clears the read-only flag so the delete succeeds, then creates the file with CreateNew,
        /// which throws if a file appears at that path in between.
        /// </summary>
        void Pack(string packageName)
        {
            if (File.Exists(packageName))
            {
                File.SetAttributes(packageName, File.GetAttributes(packageName) & ~FileAttributes.ReadOnly);
                File.Delete(packageName);
            }

            using (var stream = File.Open(packageName, FileMode.CreateNew))
                Pack(stream);
        }

        void Pack(Stream stream)
        {
            // Rewinds and truncates so that the package replaces all earlier content; the stream
            // must support seeking and writing.
            stream.Seek(0, SeekOrigin.Begin);
            stream.SetLength(0);

            using (Package package = Package.Open(stream, FileMode.CreateNew))
            {
                // The directory names used here must match Unpack's case labels exactly; an empty
                // name places project.xml at the root, which Unpack reads as the project.
                SerialisationUtils.AddObject(package, "", this, "project.xml");
                SerialisationUtils.AddCollectionAsSingleStream(package, "Zone", this._Zones, null);
                // AddCollection writes one part per object, which Unpack reads back with
                // GetObject; the single-stream calls pair with GetObjects and the element tag.
                SerialisationUtils.AddCollection(package, "Mappings", this._Mappings);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Location", this._Locations, null);
                SerialisationUtils.AddCollection(package, "Assets", this._Assets);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Level", this._Levels, null);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Component", this._Components, null);
                SerialisationUtils.AddCollectionAsSingleStream(package, "ComponentType", this._ComponentTypes, null);
                SerialisationUtils.AddCollection(package, "Systems", this._Systems);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Item", this._ItemsFlat, null);
                SerialisationUtils.AddCollectionAsSingleStream(package, "Person", this._Persons, null);
                SerialisationUtils.AddCollectionAsSingleStream(package, "ProjectAttributesSource", this._ProjectAttributesSources, null);
            }
        }
        #endregion

        /// <summary>
        /// Always true for the project.
        /// </summary>
        [Browsable(false)]
        public bool CanMoveChlidFolders { get { return true; } }

        /// <summary>
        /// Mueve la carpeta a continuación de otra
        /// </summary>
        /// <param name="child">carpeta</param>
        /// <param name="destination">destino. null indica que se mueva la carpeta al principio</param>
        public bool MoveChlidFolderBefore(ProjectFolder child, ProjectFolder destination)
        {
            // Places the child directly after the destination: moving A onto C in [A,B,C] gives
            // [B,C,A], and moving C onto A gives [A,C,B].
            if (destination != null)
            {
                // Matches by Id rather than by reference, so the instance that moves is the one
                // stored in the list.
                ProjectFolder folderToMove = _Folders.FirstOrDefault((f) => f.Id == child.Id);
                ProjectFolder folderItm2 = _Folders.FirstOrDefault((f) => f.Id == destination.Id);

                if (folderToMove == null || folderItm2 == null) return false;

                var idx = _Folders.IndexOf(folderItm2);
                if (-1 == idx) return false;

                _Folders.Remove(folderToMove);
                // Looked up again after the removal, because removing a folder that sat before the
                // destination shifts it down one place; if child and destination share an Id, the
                // lookup returns -1 and the folder ends up at position 0.
                idx = _Folders.IndexOf(folderItm2);
                _Folders.Insert(idx + 1, folderToMove);
                return true;
            }
            else
            {
                // A null destination moves the child to the front of the list.
                ProjectFolder folderToMove = _Folders.FirstOrDefault((f) => f.Id == child.Id);
                if (folderToMove == null) return false;

                _Folders.Remove(folderToMove);
                _Folders.Insert(0, folderToMove);
                return true;
            }
        }

    }
}
