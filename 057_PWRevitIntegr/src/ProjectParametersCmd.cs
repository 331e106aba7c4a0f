/*
 * Declares a command built on CommandBase with a numeric id and ID_SETTINGS_PROJECT_PARAMETERS.
 */
namespace PWRevitIntegr
{
    #region Command ProjectParameters

    public partial class ProjectParametersCmd : CommandBase
    {
        public ProjectParametersCmd()
            : base(33855, "ID_SETTINGS_PROJECT_PARAMETERS")
        {
        }
    }

    #endregion
}
