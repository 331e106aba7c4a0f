/*
 * Observable holder for the project picked in the wizard, notifying through SetPropertyAndNotify
 * when set.
 */
using Bentley.Recommendation.API.V1;

namespace ConnectProjectsIntegration.Ui.WizardProjectAssociationControl
{
	public class AssociationChoice : NotifyPropertyChangedBase, IAssociationChoice
	{
		private ProjectInfo? m_chosenProject;

		public ProjectInfo? ChosenProject
		{
			get { return m_chosenProject; }
			set { SetPropertyAndNotify(ref m_chosenProject, value); }
		}
	}
}
