/*
 * Declares a command built on CommandBase with a numeric id and ID_FILE_EXTERNAL_PARAMETERS.
 */
namespace PWRevitIntegr
{
    #region Command EditSharedParameters

    public partial class EditSharedParametersCmd : CommandBase
    {
        public EditSharedParametersCmd()
            : base(33748, "ID_FILE_EXTERNAL_PARAMETERS")
        {
        }
    }

    #endregion
}
