/*
 * Wraps one attachment for editing its name and which version of its item it points to. The item
 * held at construction is the baseline for the version list and for VersionChanged.
 */
using System.Collections.Generic;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// The attachment being edited
    /// </summary>
    public class AttachmentVm : PropertyObservable
    {
        /// <summary>
        /// Captured once, so later changes to SelectedVersion do not move the baseline.
        /// </summary>
        private readonly ProjectItem _initialVersion;

        public AttachmentVm(Attachment attachment)
        {
            Attachment = attachment;
            _initialVersion = attachment == null ? null : attachment.ProjectItem;
        }

        /// <summary>
        /// The attached item and its other versions
        /// </summary>
        public List<ProjectItem> Versions
        {
            get
            {
                var versions = new List<ProjectItem>();
                // A new list is built on each read. With no attachment or no item it is empty.
                if (_initialVersion == null) return versions;
                versions.Add(_initialVersion);
                // The initial item comes first, followed by its other versions, whatever the
                // current selection is.
                versions.AddRange(_initialVersion.GetOtherVersions());
                return versions;
            }
        }

        /// <summary>
        /// The version of the item that the attachment points to
        /// </summary>
        public ProjectItem SelectedVersion
        {
            get { return Attachment == null ? null : Attachment.ProjectItem; }
            set
            {
                // Skipping null attachments and unchanged values avoids raising change events that
                // would do nothing.
                if (Attachment == null || Attachment.ProjectItem == value) return;
                Attachment.ProjectItem = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedVersion));
                // VersionChanged is computed from SelectedVersion, so its listeners are told too.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => VersionChanged));
            }
        }

        public bool VersionChanged
        {
            // Compares the current item with the construction-time item using the != operator.
            get { return SelectedVersion != _initialVersion; }
        }

        public Attachment Attachment { get; private set; }

        public string Name
        {
            get { return Attachment == null ? null : Attachment.Name; }
            set
            {
                if (Attachment == null || Attachment.Name == value) return;
                Attachment.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            }
        }
    }
}
