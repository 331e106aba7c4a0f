/*
 * Defines the shared, observable holder for the project a user picks for association, together
 * with a default implementation that raises PropertyChanged when the chosen project changes.
 */
using Bentley.Connect.Client.API.V1.Interface;
using Bentley.ProjectWise.Logging.Managed;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Bentley.ProjectWise.ConnectIntegration.WizardProjectAssociationControl
{
    /// <summary>
    /// Interface defining properties for linking an Connect project into ProjectWise.
    /// </summary>
    public interface IAssociationChoice : INotifyPropertyChanged
    {
        IProjectInfo ChosenProject { get; set; }
    }

    /// <summary>
    /// Default implementation of <see cref="IAssociationChoice"/>.
    /// </summary>
    public class AssociationChoice : NotifyPropertyChangedBase, IAssociationChoice
    {
        // +===============+===============+===============+===============+===============+=======
        #region IAssociationChoice

        public IProjectInfo ChosenProject
        {
            get { return m_chosenProject; }
            // Assigning the same instance again raises nothing. Assigning a different instance, or
            // null after a project, raises PropertyChanged with the name ChosenProject, which view
            // models observing the choice rely on.
            set { SetPropertyAndNotify(ref m_chosenProject, value); }
        }

        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Private Data

        private IProjectInfo m_chosenProject;
        #endregion
    }
}
