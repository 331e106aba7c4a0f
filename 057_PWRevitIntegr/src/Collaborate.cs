/*
 * Declares a command whose behavior comes from CommandBase, given a numeric id and key.
 */
namespace PWRevitIntegr
{
    #region Command Collaborate

    public class Collaborate : CommandBase
    {
        public Collaborate()
            : base(54057, "ID_COLLABORATE")
        {
        }
    }

    #endregion
}
