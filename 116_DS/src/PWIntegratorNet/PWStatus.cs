/*
 * Defines short string codes for statuses as constants, so other code can compare or assign them
 * by name.
 */
namespace PWIntegratorNet
{
    class PWStatus
    {
        public const string ComingIn = "CI";
        public const string In = "I";
        public const string GoingOut = "GO";
        public const string Out = "O";
        public const string OutExported = "OX";
        public const string OutShared = "OS";
        public const string InFinal = "IF";
        public const string Moving = "M";
        /// <summary>
        /// Each code here is distinct from the others.
        /// </summary>
        public const string SetComingIn = "SI";
        public const string SetGoingOut = "SO";
    }
}
