/*
 * A view model that exposes one project component to an editor. Name and Type read and write
 * straight through to the wrapped Component and raise change notifications, and Types lists the
 * project's component types as choices. Component and Project must be set before any of these
 * properties are read.
 */
using System.Collections.Generic;
using PwdiProject;

namespace PwdiProjectPresentation.Editors
{
    public class ComponentEditorVm : PropertyObservable
    {
        public PwdiProject.Component Component { get; set; }
        public PwdiProject.Project Project { get; set; }

        public string Name
        {
            get { return Component.Name; }
            set
            {
                Component.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            }
        }

        /// <summary>
        /// Component.Type is assigned before the Name fallback, so the rest of the object is
        /// consistent when Name raises its own notification.
        /// </summary>
        public ComponentType Type
        {
            get { return Component.Type; }
            set
            {
                Component.Type = value;
                // Fills only an empty Name with the chosen type's name, so a name the user typed
                // is never overwritten.
                if (string.IsNullOrEmpty(Name) && value != null) Name = value.Name;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Type));
            }
        }

        public IEnumerable<PwdiProject.ComponentType> Types
        {
            get { return this.Project.ComponentTypes; }
        }
    }
}
