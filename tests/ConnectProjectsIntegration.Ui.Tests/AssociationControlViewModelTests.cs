/*
 * Drives AssociationControlViewModel through the AssociationChoice it watches. Setting
 * ChosenProject fills ChosenProjectProperties and enables ClearSelectionCommand, and running that
 * command clears both the choice and the view model's properties.
 */
using System;
using System.Linq;
using System.Windows.Threading;
using Bentley.Recommendation.API.V1;
using ConnectProjectsIntegration.Ui.WizardProjectAssociationControl;
using Xunit;

namespace ConnectProjectsIntegration.Ui.Tests
{
    public class AssociationControlViewModelTests
    {
        [Fact]
        public void ChosenProject_ListsItsPropertiesSortedAndClearSelectionForgetsIt()
        {
            var choice = new AssociationChoice();
            // The view model gets the current thread's dispatcher and is disposed at the end of
            // the using block.
            using (var viewModel = new AssociationControlViewModel(Dispatcher.CurrentDispatcher, choice))
            {
                Assert.Null(viewModel.ChosenProjectProperties);
                Assert.False(viewModel.ClearSelectionCommand.CanExecute);

                var id = Guid.NewGuid();
                choice.ChosenProject = new ProjectInfo { ID = id, Name = "Bridge", Number = "B-1" };

                var properties = viewModel.ChosenProjectProperties.ToList();
                // Properties are listed sorted by name (ID, Name, Number), each with the chosen
                // project's value.
                Assert.Equal(new[] { "ID", "Name", "Number" }, properties.Select(p => p.Name));
                Assert.Equal(id, properties[0].Value);
                Assert.Equal("Bridge", properties[1].Value);
                Assert.True(viewModel.ClearSelectionCommand.CanExecute);

                viewModel.ClearSelectionCommand.Execute(null);
                Assert.Null(choice.ChosenProject);
                Assert.Null(viewModel.ChosenProjectProperties);
                Assert.False(viewModel.ClearSelectionCommand.CanExecute);
            }
        }
    }
}
