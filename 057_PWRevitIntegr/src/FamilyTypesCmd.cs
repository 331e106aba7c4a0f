/*
 * Declares a command built on CommandBase with a numeric id and ID_FAMILY_TYPE.
 */
namespace PWRevitIntegr
{
    #region Command FamilyTypes

    public partial class FamilyTypesCmd : CommandBase
    {
        public FamilyTypesCmd()
            : base(33203, "ID_FAMILY_TYPE")
        {
        }
    }

    #endregion
}
