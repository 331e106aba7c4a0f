namespace Bentley.SelectServer.SES.ApiContracts.EntitlementAdminService
{
    /// <summary>
    /// The access settings that remain are <see cref="Allowed"/> and <see cref="Denied"/>. <see cref="Allowed"/>
    /// indicates the member is to have access to the product, <see cref="Denied"/> explicitly blocks it.
    /// 
    /// Previously there were more access levels: <para/>
    /// <see cref="Access"/> controls what level of access this is: <para/>
    /// Allowed - Users in impacted subscription are granted access to product at this level or lower. Users in countries on the banned list are still blocked.<para/>
    /// AccessToProductOnly  - Users in impacted subscription only have access to this product and the no access product.<para/>
    /// DeniedWithException  - Users in impacted subscription that are on the countries list are granted access to product at this level or lower. Users in countries on the banned list are still blocked.<para/>
    /// Denied               - Users in impacted subscription are blocked from having access to product explicitly. This condition takes precedence over all other access settings.<para/>
    /// <para/>
    /// See the Select Server Help page "Controlling Product Access: Restricting Specific Users" for details on the options.<para/>
    /// </summary>
    public enum Access
    {
        /// <summary>
        /// Access to the impacted parties is explicitly allowed, if not banned/restricted elsewhere.
        /// </summary>
        Allowed = 1,

        /// <summary>
        /// Access to the impacted parties is explicitly blocked, this counts as a ban. Only an admin can override (together with access by role, if defined).
        /// </summary>
        Denied = 3,
    }
}
