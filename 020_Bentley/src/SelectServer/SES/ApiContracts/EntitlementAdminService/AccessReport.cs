using System;
using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementAdminService
{
    /// <summary>
    /// The entitlement access report that eSS sends to eCommerce (is the same as the object we already sent to ADOPT to display per env).
    /// It has a restriction property and combines old group overrides with new ones.
    /// </summary>
    public class ProductAccessReport
    {
        /// <summary>
        /// SecurableId to identify product
        /// </summary>
        public Guid SecurableId { get; set; }

        /// <summary>
        /// List of country product overrides.
        /// </summary>
        public List<ProductCountryOverride> ProductCountryOverrides { get; set; }

        /// <summary>
        /// List of user access overrides.
        /// </summary>
        public List<UserAccessOverride> UserOverrides { get; set; }

        /// <summary>
        /// List of group access overrides
        /// </summary>
        public List<RestrictedGroupAccessOverride> GroupOverrides { get; set; }

        /// <summary>
        /// List of legacy group access overrides
        /// </summary>
        public List<GroupAccessOverride> LegacyGroupOverrides { get; set; }
    }

    /// <summary>
    /// ProductCountryOverride contract, this is a copy of entitled country with product info
    /// </summary>
    public class ProductCountryOverride
    {
        /// <summary>
        /// Gets or sets CountryIso.
        /// </summary>
        public string CountryIso { get; set; }

        /// <summary>
        /// Gets or sets ProductName.
        /// </summary>
        public string ProductName { get; set; }

        /// <summary>
        /// Gets or sets Setting.
        /// </summary>
        public Access Setting { get; set; }
    }

    /// <summary>
    /// GroupOverride contract for Legacy Groups, deprecated
    /// </summary>
    public class GroupAccessOverride : AccessOverride
    {
        /// <summary>
        /// Gets or sets GroupName.
        /// </summary>
        public string GroupName { get; set; }
        public Guid GroupId { get; set; }
    }

    /// <summary>
    /// Groups with restrictions contract
    /// </summary>
    public class RestrictedGroupAccessOverride : GroupAccessOverride
    {
        /// <summary>
        /// If the group's only restriction is to allow portal access to their other entitled products.
        /// </summary>
        public bool AllowOtherProducts { get; set; }
    }

    /// <summary>
    /// UserAccessReport for reported user access
    /// </summary>
    public class UserAccessReport
    {
        /// <summary>
        /// Gets or sets UserAccessOverrides.
        /// </summary>
        public List<UserAccessOverride> UserAccessOverrides { get; set; }
    }

    /// <summary>
    /// AccessOverride contract
    /// </summary>
    public class AccessOverride
    {
        /// <summary>
        /// Gets or sets setting.
        /// </summary>
        public Access Setting { get; set; }

        /// <summary>
        /// Gets or sets lastChangeTime.
        /// </summary>
        public DateTime LastChange { get; set; }

        /// <summary>
        /// Gets or sets CountryIso.
        /// </summary>
        public string CountryIso { get; set; }

        /// <summary>
        /// Gets or sets productId.
        /// </summary>
        public int ProductId { get; set; }

        /// <summary>
        /// Gets or sets featureString.
        /// </summary>
        public string FeatureString { get; set; }

        /// <summary>
        /// Gets or sets ProductName.
        /// </summary>
        public string ProductName { get; set; }

        /// <summary>
        /// Gets or sets principal type.
        /// </summary>
        public string PrincipalType { get; set; }

        /// <summary>
        /// Gets or sets is deleted boolean.
        /// This only exists to be backwards compatable.
        /// </summary>
        public bool IsDeleted { get; set; }

        /// <summary>
        /// Gets or sets the SAP ID to identify customer.
        /// </summary>
        public long UltimateSapId { get; set; }

        /// <summary>
        /// Gets or sets the GUID that identifies the product being managed.
        /// </summary>
        public Guid SecurableId { get; set; }

        /// <summary>
        /// Gets or sets PrincipalId.
        /// </summary>
        public string PrincipalId { get; set; }
    }

    /// <summary>
    /// UserAccessOverride contract
    /// </summary>
    public class UserAccessOverride : AccessOverride
    {
        /// <summary>
        /// Gets or sets FirstName.
        /// </summary>
        public string FirstName { get; set; }

        /// <summary>
        /// Gets or sets LastName.
        /// </summary>
        public string LastName { get; set; }

        /// <summary>
        /// Gets or sets Email.
        /// </summary>
        public string Email { get; set; }

        /// <summary>
        /// Gets or sets ImsId.
        /// </summary>
        public Guid ImsId { get; set; }
    }
}
