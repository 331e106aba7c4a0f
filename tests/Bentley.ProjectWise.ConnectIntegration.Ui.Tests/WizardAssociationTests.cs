/*
 * Tests that the association view model shows the chosen project's properties and forgets them on
 * ClearSelection. The constructor signs in and adds a "Bridge" project so that GetProject finds
 * it; Dispose signs out, and xUnit runs both around each test.
 */
using System;
using System.Linq;
using System.Windows.Threading;
using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.API.V1.Interface;
using Bentley.ProjectWise.ConnectIntegration.WizardProjectAssociationControl;
using Xunit;

namespace Bentley.ProjectWise.ConnectIntegration.Ui.Tests
{
    public class WizardAssociationTests : IDisposable
    {
        readonly Guid m_projectId = Guid.NewGuid();

        public WizardAssociationTests()
        {
            ConnectClientAPI.SignIn(Guid.NewGuid().ToString(), "user", "A User");
            ConnectClientAPI.AddProject(m_projectId.ToString(), "Bridge");
        }

        public void Dispose()
        {
            ConnectClientAPI.SignOut();
        }

        [Fact]
        public void ChosenProject_ListsItsPropertiesAndClearSelectionForgetsIt()
        {
            // the project as the CONNECTION client hands it to the wizard's chooser
            IProjectInfo project = new ConnectClientAPI().GetProject(m_projectId.ToString());

            var choice = new AssociationChoice();
            // The view model watches the AssociationChoice it is given, runs on the current
            // thread's dispatcher, and is disposed at the end of the block.
            using (var viewModel = new AssociationControlViewModel(Dispatcher.CurrentDispatcher, choice))
            {
                // Nothing is chosen yet, so there is nothing to clear.
                Assert.False(viewModel.ClearSelectionCommand.CanExecute);
                // Setting the project on the choice fills the view model's property list.
                choice.ChosenProject = project;

                // Id and Active are on the ignore lists; the rest sorted by name
                var names = viewModel.ChosenProjectProperties.Select(p => p.Name).ToList();
                Assert.Contains("Name", names);
                Assert.DoesNotContain("Id", names);
                Assert.DoesNotContain("Active", names);
                // Ordinal order, so upper case sorts before lower case.
                Assert.Equal(names.OrderBy(n => n, StringComparer.Ordinal), names);
                Assert.Equal("Bridge", viewModel.ChosenProjectProperties.Single(p => p.Name == "Name").Value);

                // Clearing resets both the choice and the property list to null.
                viewModel.ClearSelectionCommand.Execute(null);
                Assert.Null(choice.ChosenProject);
                Assert.Null(viewModel.ChosenProjectProperties);
            }
        }
    }
}
