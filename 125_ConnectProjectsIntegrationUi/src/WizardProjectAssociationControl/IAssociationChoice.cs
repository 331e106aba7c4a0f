/*
 * Observable slot for the wizard's chosen project, shared by the caller and the control.
 */
using System.ComponentModel;

using Bentley.Recommendation.API.V1;

namespace ConnectProjectsIntegration.Ui.WizardProjectAssociationControl
{
	public interface IAssociationChoice : INotifyPropertyChanged
	{
		ProjectInfo? ChosenProject
		{
			get;
			set;
		}
	}
}
