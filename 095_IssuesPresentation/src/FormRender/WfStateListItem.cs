/*
 * A menu entry for one workflow transition, shown by its submit text or else its first end state,
 * which runs the form's shared transition command.
 */
using IssuesPresentation.Utils;
using IssuesProvider.IrsModel;

namespace IssuesPresentation.FormRender
{
    /// <summary>
    /// A workflow transition the issue form offers besides its default one
    /// </summary>
    public class WfStateListItem
    {
        private readonly IssueFormVm _form;

        public WfStateListItem(IssueFormVm form, Transition transition)
        {
            _form = form;
            Transition = transition;
        }

        public Transition Transition { get; private set; }

        /// <summary>
        /// When SubmitDisplay is null or empty the name comes from End[0], so End must then hold at
        /// least one state.
        /// </summary>
        public string Name { get { return string.IsNullOrEmpty(Transition.SubmitDisplay) ? Transition.End[0] : Transition.SubmitDisplay; } }

        public ObservableCommand Command { get { return _form.WfTransitCmd; } }
    }
}
