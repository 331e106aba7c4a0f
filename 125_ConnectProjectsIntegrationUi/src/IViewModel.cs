namespace ConnectProjectsIntegration.Ui
{
    /// <summary>
    /// A view-related object (e.g. a view-model type).
    /// </summary>
    interface IViewModel
    {
    }
}
