using System.Collections.Generic;

namespace CivilDataShortcut
{
    // A folder of the project's ShortcutsFolders.xml: root folders carry the Civil entity and alignment type
    // codes, sub-folders take the types of their root.
    public class ProjectFolder
    {
        private DataShortcutType? _rootFolderType;
        private AlignmentType? _rootFolderAlignmentType;

        public ProjectFolder()
        {
            Folders = new List<ProjectFolder>();
            DataShortcuts = new List<DataShortcut>();
        }

        public string Name { get; set; }
        public ProjectFolder ParentFolder { get; set; }
        public int EntityType { get; set; }
        public int AlignType { get; set; }

        public DataShortcutType RootFolderType
        {
            get { return _rootFolderType ?? (DataShortcutType)EntityType; }
            set { _rootFolderType = value; }
        }

        public AlignmentType RootFolderAlignmentType
        {
            get { return _rootFolderAlignmentType ?? (AlignmentType)AlignType; }
            set { _rootFolderAlignmentType = value; }
        }

        public bool IsRootFolder { get { return ParentFolder == null; } }

        /// <summary>Path of the folder below its root folder: the names joined by backslashes.</summary>
        public string FullPath
        {
            get
            {
                if (IsRootFolder) return "";
                string parent = ParentFolder.FullPath;
                return string.IsNullOrEmpty(parent) ? Name : parent + "\\" + Name;
            }
        }
        public List<ProjectFolder> Folders { get; private set; }
        public List<DataShortcut> DataShortcuts { get; private set; }
    }
}
