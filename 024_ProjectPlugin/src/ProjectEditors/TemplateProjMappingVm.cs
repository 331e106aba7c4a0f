using Autodesk.Revit.DB;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Mappings;
using SolriLia;
using PwdiProjectPresentation.ProjectEditors;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Mapping view model for the project template wizard. It can be rebound to a different project
    /// or document, and it returns the mapping after writing edits back into it.
    /// </summary>
    internal class TemplateProjMappingVm : ProjectMappingViewModel
    {
        public ProjectInfoVm ProjInfo { get; private set; }

        public TemplateProjMappingVm(Document doc, ProjectInfoVm pi, Mapping m) : base(doc, pi.Template, m)
        {
            this.ProjInfo = pi;
        }

        public void Reset(Project prj, Document doc)
        {
            // Reference checks skip a rebuild that would reset the selections and rows.
            if (ReferenceEquals(_prj, prj) && ReferenceEquals(_doc, doc)) return;

            _prj = prj;
            _doc = doc;
            // Clearing the target cache makes `Targets` reload for the new document before
            // `ReInit` reads it.
            _targets = null;
            ReInit();
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => HaveWarning));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => WarningText));
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Targets));
        }

        public bool CreateMapping { get; set; }

        public Mapping GetMapping()
        {
            // The mapping is written back from the rows and selections before it is returned.
            UpdateToObject();
            return _mapping;
        }
    }
}
