/*
 * Extension predicates over the role flags: three test single bits with HasFlag, and three
 * responder checks combine them so that at most one of those three is true for any value.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class IncomingPackageRecipientTypeExtensions
    {
        #region Methods

        /// <summary>
        /// Compares exactly to zero, unlike the bit tests below, so any set bit makes this false.
        /// </summary>
        public static bool IsNone(this IncomingPackageRecipientType incomingPackageRecipientType)
            => incomingPackageRecipientType == IncomingPackageRecipientType.None;

        public static bool IsPrimary(this IncomingPackageRecipientType incomingPackageRecipientType)
            => incomingPackageRecipientType.HasFlag(IncomingPackageRecipientType.Primary);

        public static bool IsAdvisor(this IncomingPackageRecipientType incomingPackageRecipientType)
            => incomingPackageRecipientType.HasFlag(IncomingPackageRecipientType.Advisor);

        public static bool IsDelegate(this IncomingPackageRecipientType incomingPackageRecipientType)
            => incomingPackageRecipientType.HasFlag(IncomingPackageRecipientType.Delegate);

        /// <summary>
        /// True only when Primary is the sole role among the three bits; Primary|Advisor (3) gives
        /// false here and true for IsAdvisorResponder.
        /// </summary>
        public static bool IsPrimaryResponder(this IncomingPackageRecipientType incomingPackageRecipientType)
            => incomingPackageRecipientType.IsPrimary() && !incomingPackageRecipientType.IsAdvisor() &&
               !incomingPackageRecipientType.IsDelegate();

        public static bool IsAdvisorResponder(this IncomingPackageRecipientType incomingPackageRecipientType)
            => incomingPackageRecipientType.IsAdvisor() && !incomingPackageRecipientType.IsDelegate();

        /// <summary>
        /// Primary is ignored here, so Primary|Delegate (5) counts as a delegate responder, while
        /// Advisor|Delegate (6) passes none of the three responder checks.
        /// </summary>
        public static bool IsDelegateResponder(this IncomingPackageRecipientType incomingPackageRecipientType)
            => !incomingPackageRecipientType.IsAdvisor() && incomingPackageRecipientType.IsDelegate();

        #endregion
    }
}
