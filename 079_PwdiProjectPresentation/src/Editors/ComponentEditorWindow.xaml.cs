/*
 * Shows an editor window owned by the project browser's main window and backs it with a view model
 * that edits a Component in place. The view model reads and writes the Component's name and type
 * directly and lists the types the Project offers. Component and Project must both be assigned
 * before bindings read the view model.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using PwdiProject;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Editors
{
    /// <summary>
    /// Interaction logic for ComponentEditorWindow.xaml
    /// </summary>
    public partial class ComponentEditorWindow : Window
    {
        public ComponentEditorWindow()
        {
            // The interop helper sets the native owner handle, which ties this window to the main
            // window so it stays above it.
            var helper = new System.Windows.Interop.WindowInteropHelper(this)
            {
                Owner = ProjectBrowserViewModel.MainWindow
            };

            InitializeComponent();
            this.SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
            this.Loaded += (sender, e) => this.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
        }
        
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // A ShowDialog caller learns that the edits were accepted only through this true
            // result. Cancel closes without setting it, so the caller gets false.
            DialogResult = true;
            Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }

    public class ComponentEditorVm : PropertyObservable
    {
        public Component Component { get; set; }

        public Project Project { get; set; }

        /// <summary>
        /// Edits go straight to the Component as the user types, not when OK is pressed.
        /// </summary>
        public string Name
        {
            get { return Component.Name; }
            set
            {
                Component.Name = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
            }
        }

        public ComponentType Type
        {
            get { return Component.Type; }
            set
            {
                Component.Type = value;
                // An empty name is filled from the chosen type through the Name setter, so the
                // name change is also announced. For example, an empty name and a type named Pump
                // give the name Pump. A name that is not empty is kept.
                if (String.IsNullOrEmpty(Name) && value != null) Name = value.Name;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Type));
            }
        }

        public IEnumerable<ComponentType> Types
        {
            get { return Project.ComponentTypes; }
        }
    }
}
