/*
 * Models one node of a project folder tree. A folder holds sub-folders and items, may be linked to
 * a repository folder, and carries role, mapping, naming and publishing settings. Parent links run
 * upward through ParentFolder, which is set by Add and during loading, and the owning Project is
 * found by walking those links. Loading has two phases: FromXmlElement builds the nested
 * sub-folders and reads item and mapping references, and then InitReferences replaces those
 * references with the loaded objects from an id map. Lookups by path or by repository id search
 * the tree depth-first, and the IMovableChildFolders members reorder the direct sub-folders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel;

namespace PwdiProject
{
    public class ProjectFolder : NamedObjectSerialisable, IWithParentFolder, IMovableChildFolders, ILinkedItem
    {
        /// <summary>
        /// Starts with empty lists so that Add, Remove and the enumerators work before any load.
        /// </summary>
        public ProjectFolder()
        {
            _folders = new List<ProjectFolder>();
            _items = new List<ProjectItem>();
        }

        #region Serialised Data

        [Browsable(false)]
        public RepositoryObjectRef MappedRepositoryFolder { get; set; }

        [Browsable(false)]
        public IEnumerable<ProjectFolder> Folders { get { return _folders; } }
        private List<ProjectFolder> _folders;

        [Browsable(false)]
        public IEnumerable<ProjectItem> Items { get { return _items; } }
        private List<ProjectItem> _items;

        /// <summary>
        /// Set only on a folder that is linked to its project directly; other folders leave it null
        /// and reach the project through Project.
        /// </summary>
        private Project _project;

        /// <summary>
        /// Add links the child back to this folder. Remove only drops the child from the list and
        /// leaves its ParentFolder unchanged.
        /// </summary>
        public void Add(ProjectFolder f) { _folders.Add(f); f.ParentFolder = this; }
        public void Add(ProjectItem i) { _items.Add(i); i.ParentFolder = this; }
        public void Remove(ProjectFolder f) { _folders.Remove(f); }
        public void Remove(ProjectItem i) { _items.Remove(i); }

        #endregion

        #region GetFolderByPath
        /// <summary>
        /// Checks this folder first, then each sub-folder depth-first in list order, and returns
        /// the first folder whose mapped repository path, lower-cased, equals path. The path
        /// argument is not lower-cased, so a caller passing mixed case finds nothing. Returns null
        /// when nothing matches.
        /// </summary>
        public ProjectFolder GetFolderByPath(string path)
        {
            if (MappedRepositoryFolder != null && MappedRepositoryFolder.RepositoryPath.ToLower() == path)
            {
                return this;
            }

            foreach (var subFolder in Folders)
            {
                var found = subFolder.GetFolderByPath(path);
                if (found != null)
                    return found;
            }

            return null;
        }
        #endregion

        /// <summary>
        /// Runs the same search as GetFolderByPath but compares the lower-cased RepositoryId, so
        /// odmaid must also be passed in lower case.
        /// </summary>
        public ProjectFolder GetFolderByOdmaid(string odmaid)
        {
            if (MappedRepositoryFolder != null && MappedRepositoryFolder.RepositoryId.ToLower() == odmaid)
            {
                return this;
            }

            foreach (var childFolder in Folders)
            {
                var found = childFolder.GetFolderByOdmaid(odmaid);
                if (found != null)
                    return found;
            }

            return null;
        }

        #region UI Data
        [Display(ResourceType = typeof(LocalizedString), Name = "Linkedfolder")]
        public string LinkedPath
        {
            get
            {
                // An unmapped folder shows an empty string rather than null.
                if (MappedRepositoryFolder == null)
                    return "";
                return MappedRepositoryFolder.RepositoryPath;
            }
        }

        [Display(ResourceType=typeof(LocalizedString), Name = "Role")]
        public FolderRole FolderRole { get; set; }

        [Display(ResourceType = typeof(LocalizedString), Name = "Mapping")]
        public Mapping AttributeMapping { get; set; }

        [Browsable(false)]
        public ProjectFolder ParentFolder { get; set; }
        
        [Browsable(false)]
        public bool PopulateWithBoundContent { get; set; }

        [Browsable(true), Display(ResourceType = typeof(LocalizedString), Name = "PopulateWithBoundContent")]
        public bool? PopulateWithBoundContentUI
        {
            get
            {
                // For working-folder and undefined roles the UI value is null rather than the
                // stored flag; the flag itself stays unchanged.
                if (FolderRole == FolderRole.WorkingFolder || FolderRole == FolderRole.Undefined)
                    return null;
                return PopulateWithBoundContent;
            }
        }

        [Browsable(false)]
        public bool CreateVersionsOnPublish { get; set; }

        [Browsable(false)]
        public bool UsesMappedLocalFolder { get; set; }


        [Browsable(true), Display(ResourceType = typeof(LocalizedString), Name = "Mappedlocalfolder")]
        public string MappedLocalFolder { get; set; }

        [Browsable(true), Display(ResourceType = typeof(LocalizedString), Name = "NamingRule")]
        public string NamingRule { get; set; }

        [Browsable(false)]
        public Project Project
        {
            get
            {
                // Uses this folder's own project if one is set; otherwise it asks the parent. The
                // chain must reach a folder whose Project was set, because a folder with neither a
                // project nor a parent dereferences a null ParentFolder.
                return _project ?? ParentFolder.Project;
            }
            set
            {
                _project = value;
            }
        }


        #endregion

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            // FolderRole is written as its integer value and the flags through ToNumString.
            // FromXmlElement reads them back with int.Parse and ToNumBool.
            element.SetAttribute("FolderRole", ((int)FolderRole).ToString());
            element.SetAttribute("PopulateWithBoundContent", PopulateWithBoundContent.ToNumString());
            element.SetAttribute("MappedLocalFolder", MappedLocalFolder);
            element.SetAttribute("UsesMappedLocalFolder", UsesMappedLocalFolder.ToNumString());
            // Sub-folders are written as whole nested elements, while items and the mapping go
            // through the AsRef helpers. This mirrors the GetObjects and GetObjectRef(s) calls in
            // FromXmlElement.
            if (AttributeMapping != null)
            {
                SerialisationUtils.AppendObjectAsRef(element, AttributeMapping, "Mapping");
            }
            if (_items != null)
            {
                SerialisationUtils.AppendCollectionAsRefs(element, _items, "Item");
            }
            if (_folders != null)
            {
                SerialisationUtils.AppendCollectionIntoRoot(element, _folders, "Folder");
            }
            if (MappedRepositoryFolder != null)
            {
                SerialisationUtils.AppendObject(element, MappedRepositoryFolder, "MappedRepositoryFolder");
            }
            // NamingRule is omitted when null, so on reload it stays at whatever value the folder
            // already held.
            if (NamingRule != null)
            {
                element.SetAttribute("NamingRule", NamingRule);
            }
            element.SetAttribute("CreateVersionsOnPublish", CreateVersionsOnPublish.ToNumString());
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            // A missing PopulateWithBoundContent resets the flag to false. The other optional
            // attributes below keep their current values when absent.
            var populateWithBoundContent = element.Attributes["PopulateWithBoundContent"];
            PopulateWithBoundContent = populateWithBoundContent != null ? populateWithBoundContent.Value.ToNumBool() : false;
            var folderRole = element.Attributes["FolderRole"];
            if (folderRole != null)
            {
                FolderRole = (FolderRole)int.Parse(folderRole.Value);
            }
            AttributeMapping = SerialisationUtils.GetObjectRef<Mapping>(element, "Mapping");
            // Sub-folders are fully built at this point, so their parent links can be set now.
            // Item parent links have to wait for InitReferences.
            _folders = SerialisationUtils.GetObjects<ProjectFolder>(element, "Folder");
            _folders.ForEach((ProjectFolder f) => f.ParentFolder = this);
            _items = SerialisationUtils.GetObjectRefs<ProjectItem>(element, "Item");
            MappedRepositoryFolder = SerialisationUtils.GetObject<RepositoryObjectRef>(element, "MappedRepositoryFolder");
            var mappedLocalFolder = element.Attributes["MappedLocalFolder"];
            if (mappedLocalFolder != null)
                MappedLocalFolder = mappedLocalFolder.Value;
            var usesMappedLocalFolder = element.Attributes["UsesMappedLocalFolder"];
            if (usesMappedLocalFolder != null)
                UsesMappedLocalFolder = usesMappedLocalFolder.Value.ToNumBool();
            var namingRule = element.Attributes["NamingRule"];
            if (namingRule != null)
                NamingRule = namingRule.Value;
            var createVersionsOnPublish = element.Attributes["CreateVersionsOnPublish"];
            if (createVersionsOnPublish != null)
                CreateVersionsOnPublish = createVersionsOnPublish.Value.ToNumBool();
        }
        
        /// <summary>
        /// Must run after FromXmlElement, with objects holding every loaded object by Id. If the
        /// mapping's Id is missing from the map, or maps to something that is not a Mapping,
        /// AttributeMapping becomes null. Only this folder's mapping and items are resolved here;
        /// sub-folders are not visited.
        /// </summary>
        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            if (AttributeMapping != null)
            {
                NamedObject am;
                objects.TryGetValue(AttributeMapping.Id, out am);
                AttributeMapping = am as Mapping;
            }
            _items = SerialisationUtils.InitReferences(_items, objects);
            // The parent links are set on the resolved items, because _items was just replaced by
            // the result of InitReferences.
            _items.ForEach((ProjectItem i) => i.ParentFolder = this);
        }

        /// <summary>
        /// Appends every descendant folder, but not this one, to folders. When items is given, it
        /// also appends the items of this folder and of all descendants. Each level's direct
        /// children are added before recursing: for a root with sub-folders A and B, where A holds
        /// A1, the folders come out as A, B, A1.
        /// </summary>
        public void CollectChildren(List<ProjectFolder> folders, List<ProjectItem> items = null)
        {
            folders.AddRange(Folders);
            if (items != null)
            {
                items.AddRange(_items);
            }
            foreach (var f in Folders)
            {
                f.CollectChildren(folders, items);
            }
        }


        [Browsable(false)]
        public bool IsPwMapped
        {
            get
            {
                // All three mapping checks apply the same rule: a mapped folder of the matching
                // repository type with a non-empty RepositoryId. Repository must be non-null
                // whenever MappedRepositoryFolder is set.
                if (MappedRepositoryFolder == null)
                    return false;
                if (MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
                    return false;
                if (string.IsNullOrEmpty(MappedRepositoryFolder.RepositoryId))
                    return false;
                return true;
            }
        }

        [Browsable(false)]
        public bool IsProjectShareMapped
        {
            get
            {
                if (MappedRepositoryFolder == null)
                    return false;
                if (MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.ProjectShare)
                    return false;
                if (string.IsNullOrEmpty(MappedRepositoryFolder.RepositoryId))
                    return false;
                return true;
            }
        }

        [Browsable(false)]
        public bool IsLocallyMapped
        {
            get
            {
                if (MappedRepositoryFolder == null)
                    return false;
                if (MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Local)
                    return false;
                if (string.IsNullOrEmpty(MappedRepositoryFolder.RepositoryId))
                    return false;
                return true;
            }
        }

        [Browsable(false)]
        public List<ProjectFolder> PresentationPath
        {
            get
            {
                // Lists the ancestors from the root down to the direct parent, excluding this
                // folder. For root R > A > B, B yields [R, A] and R yields an empty list.
                var path = new List<ProjectFolder>();
                if (ParentFolder == null)
                {
                    return path;
                }
                var c = ParentFolder;
                path.Add(c);
                for (; c.ParentFolder != null; c = c.ParentFolder)
                {
                    path.Add(c.ParentFolder);
                }
                path.Reverse();
                return path;
            }
        }

        #region IMovableChildFolders

        [Browsable(false)]
        public bool CanMoveChlidFolders
        {
            get
            {
                // Child folders can be reordered only while this folder is not linked to a
                // repository folder.
                return MappedRepositoryFolder == null;
            }
        }

        /// <summary>
        /// Moves child to just after destination among the direct sub-folders, or to the front when
        /// destination is null, matching folders by Id. With [A, B, C], moving A with destination C
        /// gives [B, C] after removal, finds C at index 1 and inserts at 2, producing [B, C, A].
        /// Returns false when a named folder is not a direct child.
        /// </summary>
        public bool MoveChlidFolderBefore(ProjectFolder child, ProjectFolder destination)
        {
            if (destination != null)
            {
                var childFolder = _folders.FirstOrDefault((f) => f.Id == child.Id);
                var destinationFolder = _folders.FirstOrDefault((f) => f.Id == destination.Id);
                if (childFolder == null || destinationFolder == null)
                    return false;
                var destinationIndex = _folders.IndexOf(destinationFolder);
                if (-1 == destinationIndex)
                    return false;
                _folders.Remove(childFolder);
                // The index is looked up again because removing a folder placed before the
                // destination shifts it left by one. If child and destination are the same folder,
                // this lookup gives -1 and the folder lands at index 0.
                destinationIndex = _folders.IndexOf(destinationFolder);
                _folders.Insert(destinationIndex + 1, childFolder);
                return true;
            }

            var myFolder = _folders.FirstOrDefault((f) => f.Id == child.Id);
            if (myFolder == null)
                return false;
            _folders.Remove(myFolder);
            _folders.Insert(0, myFolder);
            return true;
        }

        public void SortSubFoldersByName()
        {
            if (_folders != null)
            {
                // OrderBy keeps the existing order for equal names and builds a new list, so an
                // enumerable taken earlier from Folders still shows the old order.
                _folders = _folders.OrderBy(f => f.Name).ToList();
            }
        }
        #endregion
    }
}
