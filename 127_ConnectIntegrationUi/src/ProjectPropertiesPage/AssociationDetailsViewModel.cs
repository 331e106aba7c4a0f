namespace ConnectIntegration.Ui.ProjectPropertiesPage
    {
    internal class AssociationDetailsViewModel
        {
        } 
    }
