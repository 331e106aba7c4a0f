/*
 * Declares a command built on CommandBase with a numeric id and ID_EDIT_RASTER_SYMBOLS.
 */
namespace PWRevitIntegr
{
    #region Command ManageImages

    public partial class ManageImages : CommandBase
    {
        public ManageImages()
            : base(33648, "ID_EDIT_RASTER_SYMBOLS")
        {
        }
    }

    #endregion
}
