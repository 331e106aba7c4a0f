/*
 * Describes one entry of a node's context menu: its label, command, command parameter, optional
 * sub-entries and visibility. Whether the entry is enabled is worked out from the command on every
 * read rather than stored. A separator is a special entry that has no command.
 */
using System.Collections.Generic;
using System.Windows;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Util;
using PwdiProject;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.AttributeMaps;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectSchedule;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using System.Windows.Threading;
using PwdiProjectPresentation.Pages;
using System.Windows.Controls;

namespace PwdiProjectPresentation.NodeViewModels
{
    public class ContextMenuItem : PropertyObservable
    {
        private ObservableCommand _command;
        private NamedObject _parameter;
        /// <summary>
        /// Every separator is this single shared instance. IsSeparator has a private setter, so
        /// this is the only way to get an entry that reports IsSeparator as true.
        /// </summary>
        public static ContextMenuItem Separator = new ContextMenuItem()
        {
            IsSeparator = true
        };

        /// <summary>
        /// Entries start visible. Name and SubItems stay null until they are assigned.
        /// </summary>
        public ContextMenuItem()
        {
            IsVisible = true;
        }

        public ObservableCommand ItemCommand
        {
            get
            {
                return _command;
            }
            set
            {
                if (value == _command)
                {
                    return;
                }
                _command = value;
                // Both notifications are raised because a consumer of the command also needs the
                // matching parameter. Assigning the same instance again returns early and raises
                // nothing.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemCommand));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Parameter));
            }
        }

        public string Name { get; set; }

        public NamedObject Parameter
        {
            get
            {
                return _parameter;
            }
            set
            {
                if (value == _parameter)
                {
                    return;
                }
                _parameter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Parameter));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemCommand));
            }
        }

        public bool IsSeparator { get; private set; }

        public bool IsCommandItem
        {
            get { return !IsSeparator; }
        }

        public List<ContextMenuItem> SubItems { get; set; }

        public bool IsVisible { get; set; }

        /// <summary>
        /// Recomputed on each read. It is false for a separator or a missing command; otherwise it
        /// asks the command whether it can run with the current Parameter.
        /// </summary>
        public bool IsEnabled
        {
            get { return IsCommandItem && ItemCommand != null && ItemCommand.CanExecute(Parameter); }
        }
    }
}
