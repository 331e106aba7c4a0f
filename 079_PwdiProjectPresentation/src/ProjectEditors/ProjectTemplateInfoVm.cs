using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using SolriLia;

namespace PwdiProjectPresentation.ProjectEditors
{
    /// <summary>
    /// Template page of the project wizard: no template, a recent project or a browsed one
    /// </summary>
    public class ProjectTemplateInfoVm : PageContentVmBase
    {
        private bool _isNone;
        private bool _isRecent;
        private bool _isBrowsed;
        private RecentListItem _recentTemplate;
        private ProjectDocument _template;

        /// <summary>
        /// The project being created
        /// </summary>
        public ProjectInfoVm ProjInfo { get; set; }

        public bool IsNone
        {
            get { return _isNone; }
            set { _isNone = value; OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsNone)); }
        }

        public bool IsRecent
        {
            get { return _isRecent; }
            set { _isRecent = value; OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsRecent)); }
        }

        public bool IsBrowsed
        {
            get { return _isBrowsed; }
            set { _isBrowsed = value; OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsBrowsed)); }
        }

        /// <summary>
        /// Recent projects that can serve as the template
        /// </summary>
        public RecentListViewModel RecentTemplates
        {
            get { return ProjInfo.ProjBrowserVM.RecentListViewModel; }
        }

        public RecentListItem RecentTemplate
        {
            get { return _recentTemplate; }
            set { _recentTemplate = value; OnPropertyChanged(PropertySupport.ExtractPropertyName(() => RecentTemplate)); }
        }

        /// <summary>
        /// The browsed template project
        /// </summary>
        public ProjectDocument Template
        {
            get { return _template; }
            set { _template = value; OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Template)); }
        }
    }
}
