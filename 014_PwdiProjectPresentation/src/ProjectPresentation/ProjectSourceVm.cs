/*
 * Holds the display data for one project source entry: its name, image and tooltip, which only
 * this assembly can set, plus a command for starting a new project.
 */
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Util;
using PwdiProjectPresentation.Uga;
using PwdiProjectPresentationDms;
using System.Windows;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.ProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectViewPresentation;
using PwdiProjectPresentation.PmTaskManage;


namespace PwdiProjectPresentation.ProjectPresentation
{
    public class ProjectSourceVm : PropertyObservable
    {
        public string SrcName { get; internal set; }
        public string SrcImage { get; internal set; }
        public string SrcTooltip { get; internal set; }
        /// <summary>
        /// The command can be replaced from outside, unlike the three display strings.
        /// </summary>
        public RelayCommand NewProjectCmd { get; set; }
    }
}
