/*
 * Models one folder in a project tree: it owns child folders and items, points up through
 * ParentFolder, and may be mapped to a repository folder. Add wires the parent link, and the
 * lookups and CollectChildren recurse depth-first through Folders. ToXmlElement nests child
 * folders whole but writes items and the attribute mapping only as references. FromXmlElement
 * rebuilds child folders and their parent links at once, while InitReferences later looks items
 * and the mapping up by id in a supplied table. MoveChlidFolderBefore and SortSubFoldersByName
 * reorder the direct child folders.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Xml;

namespace PwdiProject
{
    public class ProjectFolder : NamedObjectSerialisable, IWithParentFolder, IMovableChildFolders, ILinkedItem
    {
        /// <summary>
        /// Direct child folders, in the order the reorder methods maintain.
        /// </summary>
        private List<ProjectFolder> _folders;
        private List<ProjectItem> _items;
        /// <summary>
        /// Set only where assigned; when it is null, the Project getter falls back to the parent's
        /// project.
        /// </summary>
        private Project _project;

        public ProjectFolder()
        {
            _folders = new List<ProjectFolder>();
            _items = new List<ProjectItem>();
        }

        [Browsable(false)]
        public RepositoryObjectRef MappedRepositoryFolder { get; set; }

        [Browsable(false)]
        public IEnumerable<ProjectFolder> Folders
        {
            get { return _folders; }
        }

        [Browsable(false)]
        public IEnumerable<ProjectItem> Items
        {
            get { return _items; }
        }

        /// <summary>
        /// Also sets the child's ParentFolder to this folder, which Project and PresentationPath
        /// rely on.
        /// </summary>
        public void Add(ProjectFolder f)
        {
            _folders.Add(f);
            f.ParentFolder = this;
        }

        public void Add(ProjectItem i)
        {
            _items.Add(i);
            i.ParentFolder = this;
        }

        public void Remove(ProjectFolder f)
        {
            _folders.Remove(f);
        }

        public void Remove(ProjectItem i)
        {
            _items.Remove(i);
        }

        /// <summary>
        /// Searches depth-first from this folder and returns the first folder whose lowercased
        /// mapped path equals path exactly. The argument is not lowercased, so a path containing
        /// capitals never matches. Unmapped folders are skipped, but their children are still
        /// searched.
        /// </summary>
        public ProjectFolder GetFolderByPath(string path)
        {
            if (MappedRepositoryFolder != null && MappedRepositoryFolder.RepositoryPath.ToLower() == path)
            {
                return this;
            }

            foreach (var folder in Folders)
            {
                var foundInLower = folder.GetFolderByPath(path);
                if (foundInLower != null)
                {
                    return foundInLower;
                }
            }
            return null;
        }

        /// <summary>
        /// Same search as GetFolderByPath, but compares the lowercased RepositoryId with odmaid.
        /// </summary>
        public ProjectFolder GetFolderByOdmaid(string odmaid)
        {
            if (MappedRepositoryFolder != null && MappedRepositoryFolder.RepositoryId.ToLower() == odmaid)
            {
                return this;
            }

            foreach (var folder in Folders)
            {
                var foundInLower = folder.GetFolderByOdmaid(odmaid);
                if (foundInLower != null)
                {
                    return foundInLower;
                }
            }
            return null;
        }
        [Display(ResourceType = typeof(LocalizedString), Name = "Linkedfolder")]
        public string LinkedPath
        {
            get
            {
                if (MappedRepositoryFolder == null)
                {
                    return "";
                }
                return MappedRepositoryFolder.RepositoryPath;
            }
        }
        [Display(ResourceType = typeof(LocalizedString), Name = "Role")]
        public FolderRole FolderRole { get; set; }
        [Display(ResourceType = typeof(LocalizedString), Name = "Mapping")]
        public Mapping AttributeMapping { get; set; }
        [Browsable(false)]
        public ProjectFolder ParentFolder { get; set; }
        [Browsable(false)]
        public bool PopulateWithBoundContent { get; set; }
        [Display(ResourceType = typeof(LocalizedString), Name = "PopulateWithBoundContent")]
        [Browsable(true)]
        public bool? PopulateWithBoundContentUI
        {
            // Yields null for the WorkingFolder and SubDeliverableFulfillmentFolder roles, and the
            // stored flag for every other role.
            get { return FolderRole != FolderRole.WorkingFolder && FolderRole != FolderRole.SubDeliverableFulfillmentFolder ? (bool?)PopulateWithBoundContent : null; }
        }

        [Browsable(false)]
        public bool UsesMappedLocalFolder { get; set; }

        [Browsable(true)]
        [Display(ResourceType = typeof(LocalizedString), Name = "Mappedlocalfolder")]
        public string MappedLocalFolder { get; set; }

        [Browsable(true)]
        [Display(ResourceType = typeof(LocalizedString), Name = "NamingRule")]
        public string NamingRule { get; set; }

        [Browsable(false)]
        public Project Project
        {
            // Walks up through the parents until one has _project set. A folder with neither
            // _project nor a parent throws, so the root must have Project assigned.
            get { return _project ?? ParentFolder.Project; }
            set { _project = value; }
        }

        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            element.SetAttribute("FolderRole", ((int)FolderRole).ToString());
            element.SetAttribute("PopulateWithBoundContent", SerialisationUtils.ToNumString(PopulateWithBoundContent));
            element.SetAttribute("MappedLocalFolder", MappedLocalFolder);
            element.SetAttribute("UsesMappedLocalFolder", SerialisationUtils.ToNumString(UsesMappedLocalFolder));

            if (AttributeMapping != null)
            {
                SerialisationUtils.AppendObjectAsRef(element, AttributeMapping, "Mapping");
            }
            // Only references are written for items and the mapping; InitReferences resolves them
            // after loading.
            if (_items != null)
            {
                SerialisationUtils.AppendCollectionAsRefs(element, _items, "Item");
            }

            if (_folders != null)
            {
                // Folders not serialised as refs but whole structure
                SerialisationUtils.AppendCollectionIntoRoot(element, _folders, "Folder");
            }

            if (MappedRepositoryFolder != null)
            {
                SerialisationUtils.AppendObject(element, MappedRepositoryFolder, "MappedRepositoryFolder");
            }

            // Written only when set; FromXmlElement leaves NamingRule unchanged when the attribute
            // is absent.
            if (NamingRule != null)
            {
                element.SetAttribute("NamingRule", NamingRule);
            }
        }

        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);

            // PopulateWithBoundContent and FolderRole are required on read, since a missing
            // attribute gives null and reading Value throws. The attributes read further down are
            // optional.
            PopulateWithBoundContent = SerialisationUtils.ToNumBool(element.Attributes["PopulateWithBoundContent"].Value);

            FolderRole = (FolderRole)int.Parse(element.Attributes["FolderRole"].Value);

            AttributeMapping = SerialisationUtils.GetObjectRef<Mapping>(element, "Mapping");
            // Child folders are rebuilt in full here, so their parent links can be set at once;
            // items get theirs only in InitReferences.
            _folders = SerialisationUtils.GetObjects<ProjectFolder>(element, "Folder");
            _folders.ForEach(f => f.ParentFolder = this);

            _items = SerialisationUtils.GetObjectRefs<ProjectItem>(element, "Item");
            MappedRepositoryFolder =
                SerialisationUtils.GetObject<RepositoryObjectRef>(element, "MappedRepositoryFolder");

            var m = element.Attributes["MappedLocalFolder"];
            if (m != null)
            {
                MappedLocalFolder = m.Value;
            }
            var u = element.Attributes["UsesMappedLocalFolder"];
            if (u != null)
            {
                UsesMappedLocalFolder = SerialisationUtils.ToNumBool(u.Value);
            }

            var nr = element.Attributes["NamingRule"];
            if (nr != null)
            {
                NamingRule = nr.Value;
            }
        }

        /// <summary>
        /// Replaces the mapping reference with the object of the same Id from objects. If the id is
        /// absent, TryGetValue leaves mapping null, so AttributeMapping becomes null. Items are
        /// then resolved through SerialisationUtils and given this folder as parent.
        /// </summary>
        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            if (AttributeMapping != null)
            {
                NamedObject mapping;
                objects.TryGetValue(AttributeMapping.Id, out mapping);
                AttributeMapping = mapping as Mapping;
            }
            _items = SerialisationUtils.InitReferences(_items, objects);
            _items.ForEach(i => i.ParentFolder = this);
        }

        /// <summary>
        /// Appends this folder's direct children and then recurses into each, so the folder itself
        /// is not included. For a root holding A and B, where A holds A1 and B holds B1, folders
        /// receives A, B, A1, B1. Items are gathered the same way, starting with this folder's own,
        /// only when a list is passed.
        /// </summary>
        public void CollectChildren(List<ProjectFolder> folders, List<ProjectItem> items = null)
        {
            folders.AddRange(Folders);
            if (items != null)
            {
                items.AddRange(_items);
            }
            foreach (var folder in Folders)
            {
                folder.CollectChildren(folders, items);
            }
        }

        [Browsable(false)]
        public bool IsPwMapped
        {
            get
            {
                if (MappedRepositoryFolder == null)
                {
                    return false;
                }
                // Reading RepositoryType requires the mapped folder's Repository to be set; the
                // same holds in IsProjectShareMapped and IsLocallyMapped.
                if (MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.PW)
                {
                    return false;
                }
                return !string.IsNullOrEmpty(MappedRepositoryFolder.RepositoryId);
                
            }
        }

        [Browsable(false)]
        public bool IsProjectShareMapped
        {
            get
            {
                if (MappedRepositoryFolder == null)
                {
                    return false;
                }
                if (MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.ProjectShare)
                {
                    return false;
                }
                return !string.IsNullOrEmpty(MappedRepositoryFolder.RepositoryId);
            }
        }

        [Browsable(false)]
        public bool IsLocallyMapped
        {
            get
            {
                if (MappedRepositoryFolder == null)
                {
                    return false;
                }
                if (MappedRepositoryFolder.Repository.RepositoryType != RepositoryType.Local)
                {
                    return false;
                }
                return !string.IsNullOrEmpty(MappedRepositoryFolder.RepositoryId);
            }
        }

        /// <summary>
        /// Lists the ancestors from the root down to the direct parent, excluding this folder. For
        /// root R holding P holding this folder, the result is R, P; a root yields an empty list.
        /// </summary>
        [Browsable(false)]
        public List<ProjectFolder> PresentationPath
        {
            get
            {
                var list = new List<ProjectFolder>();
                if (ParentFolder == null)
                {
                    return list;
                }
                var p = ParentFolder;
                list.Add(p);
                while (p.ParentFolder != null)
                {
                    p = p.ParentFolder;
                    list.Add(p);
                }
                list.Reverse();
                return list;
            }
        }

        [Browsable(false)]
        public bool CanMoveChlidFolders
        {
            get
            {
                // Child folders can be reordered only while this folder has no mapped repository
                // folder.
                return MappedRepositoryFolder == null;
            }
        }

        /// <summary>
        /// With a destination, the child is placed directly after it, so moving C with destination
        /// A in A, B, C gives A, C, B. A null destination moves the child to the front. Children
        /// are matched by Id, and the method returns false when either one is not a direct child.
        /// </summary>
        public bool MoveChlidFolderBefore(ProjectFolder child, ProjectFolder destination)
        {
            if (destination != null)
            {
                var c = _folders.FirstOrDefault(f => f.Id == child.Id);
                var d = _folders.FirstOrDefault(f => f.Id == destination.Id);
                if (c == null || d == null)
                {
                    return false;
                }
                var index = _folders.IndexOf(d);
                if (-1 == index)
                {
                    return false;
                }
                _folders.Remove(c);
                // The index is read again because removing a child that sits before the
                // destination shifts it one place left; moving A after C in A, B, C gives B, C, A.
                index = _folders.IndexOf(d);
                _folders.Insert(index + 1, c);
                return true;
            }
            var child2 = _folders.FirstOrDefault(f => f.Id == child.Id);
            if (child2 == null)
            {
                return false;
            }
            _folders.Remove(child2);
            _folders.Insert(0, child2);
            return true;
        }

        public void SortSubFoldersByName()
        {
            // OrderBy is stable, so folders with equal names keep their relative order; the field
            // then holds a new list.
            if (_folders != null)
            {
                _folders =
                    _folders.OrderBy(f => f.Name).ToList();
            }
        }
    }
}
