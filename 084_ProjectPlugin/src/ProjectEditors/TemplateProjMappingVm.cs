/*
 * Edits the attribute mapping for a project template, built on ProjectMappingViewModel with the
 * template taken from the ProjectInfoVm it is given. Reset swaps the project and document,
 * rebuilds the state and raises change notices. GetMapping writes the edits into the mapping
 * before returning it.
 */
using Autodesk.Revit.DB;
using PwdiProject;
using PwdiProjectPresentation.ProjectEditors;

namespace ProjectPlugin.ProjectEditors
{
    public class TemplateProjMappingVm : ProjectMappingViewModel
    {
        public ProjectInfoVm ProjInfo { get; private set; }

        public TemplateProjMappingVm(Document doc, ProjectInfoVm pi, Mapping m)
            : base(doc, pi.TempProjectTemplate, m)
        {
            ProjInfo = pi;
        }

        public void Reset(Project prj, Document doc)
        {
            // Returns early for the same pair, so targets are not rebuilt and no change notices
            // are raised.
            if (_prj == prj && _doc == doc) return;

            _prj = prj;
            _doc = doc;

            // Clearing the cached targets before ReInit makes them rebuild for the new project and
            // document.
            _targets = null;

            ReInit();

            OnPropertyChanged(PwdiProjectPresentation.PropertySupport.ExtractPropertyName(() => HaveWarning));
            OnPropertyChanged(PwdiProjectPresentation.PropertySupport.ExtractPropertyName(() => WarningText));
            OnPropertyChanged(PwdiProjectPresentation.PropertySupport.ExtractPropertyName(() => Targets));
        }

        /// <summary>
        /// if true the mapping will be created even if Mapping = null
        /// </summary>
        public bool CreateMapping { get; set; }

        public Mapping GetMapping()
        {
            // Writes the grid edits into _mapping first, so the caller gets current values.
            UpdateToObject();
            return _mapping;
        }
    }
}
