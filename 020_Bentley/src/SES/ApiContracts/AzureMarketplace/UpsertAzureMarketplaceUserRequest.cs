/*
 * Input for adding, updating or soft-deleting a user of an ultimate; the IMS id may be absent,
 * while InsertedBy cannot be null.
 */
using System;

namespace Bentley.SES.ApiContracts.AzureMarketplace
{
    public class UpsertAzureMarketplaceUserRequest
    {
        public string? UltimateId { get; set; }

        public string? UserEmail { get; set; }

        public string? Phone { get; set; }

        public string? UserRole { get; set; }

        public Guid? ImsId { get; set; }

        public bool IsDeleted { get; set; }

        public Guid InsertedBy { get; set; }
    }
}
