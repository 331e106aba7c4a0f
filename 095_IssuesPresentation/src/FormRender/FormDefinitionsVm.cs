using System.Collections.Generic;
using IssuesProvider.IrsModel;

namespace IssuesPresentation.FormRender
{
    /// <summary>
    /// The forms the user chooses from when creating an issue
    /// </summary>
    public class FormDefinitionsVm
    {
        public IEnumerable<FormDefinition> FormDefinitions { get; set; }

        public FormDefinition SelectedFormDefinition { get; set; }
    }
}
