/*
 * Bindable view model for one project source entry: its display name, image path, tooltip, and the
 * command that starts a new project there.
 */
using ProjectWise.Integrations.Common.Utils;
using Ump = PwdiProjectPresentation.Messages.Ump;

namespace PwdiProjectPresentation.ProjectPresentation
{
    using System;

    public class ProjectSourceVm:PropertyObservable
    {
       
        public String SrcName { get; internal set; }
        public String SrcImage { get; internal set; }
        public string SrcTooltip { get; internal set; }
        public RelayCommand NewProjectCmd { get; set; }
    }
}
