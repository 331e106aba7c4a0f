/*
 * Collects per-participant permission changes and uploads them as one JSON document to a blob.
 * Callers fill the added, modified and deleted collections, with modified entries holding both the
 * old and new permissions. Save then asks the repository client for the blob URI under the
 * "PW_SYNC_SNAPSHOT_DELTA" setting, stamps SaveDate, serializes this object and writes it through
 * SyncSnapshot.WriteStringToBlobAsync.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Azure.Storage.Blobs;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace Bentley.Deliverables.Gateway.Helpers
{
    internal class SyncSnapshotDelta
    {
        public Dictionary<string, UserPermissionsWithMembership> ParticipantsAdded { get; private set; }

        public Dictionary<string, UpdatedUserPermissionsWithMembership> ParticipantsModified { get; private set; }

        public List<string> ParticipantsDeleted { get; private set; }

        public DateTime SaveDate { get; private set; }

        internal SyncSnapshotDelta()
        {
            ParticipantsAdded = new Dictionary<string, UserPermissionsWithMembership>();
            ParticipantsModified = new Dictionary<string, UpdatedUserPermissionsWithMembership>();
            ParticipantsDeleted = new List<string>();
        }

        internal void AddUpdatedParticipant(string userEmail, UserPermissionsWithMembership newPermissions, UserPermissionsWithMembership oldPermissions)
        {
            var updated = new UpdatedUserPermissionsWithMembership
            {
                NewPermissions = newPermissions,
                OldPermissions = oldPermissions
            };
            // Dictionary.Add throws ArgumentException if the same email key is added twice, so
            // each participant can be recorded as modified only once.
            ParticipantsModified.Add(userEmail, updated);
        }

        internal async Task Save(ILogContext context, BTSTypes.Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
        {
            Uri settingsUri = GetSettingsUri(context, wsgClient, bentleyConnectKey, projectGuid);
            // SaveDate is set before serialization so the written JSON carries it, in local time.
            SaveDate = DateTime.Now;

            // No credential is passed, so the request is authorized only by whatever the returned
            // URI carries.
            var blobClient = new BlobClient(settingsUri, (BlobClientOptions)null);
            // Null and default-valued members are left out, but empty collections are not null and
            // still appear as {} or []. Property names become camelCase, such as
            // "participantsAdded".
            var settings = new JsonSerializerSettings
            {
                DefaultValueHandling = DefaultValueHandling.Ignore,
                ContractResolver = new CamelCasePropertyNamesContractResolver(),
                NullValueHandling = NullValueHandling.Ignore
            };
            string json = JsonConvert.SerializeObject(this, settings);
            await SyncSnapshot.WriteStringToBlobAsync(blobClient, json).ConfigureAwait(false);
        }

        private static Uri GetSettingsUri(ILogContext context, BTSTypes.Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
        {
            context.Log("Client.Operations.GetSettingsBlobUri ({0}, {1})", bentleyConnectKey, projectGuid);
            return wsgClient.Operations.GetSettingsBlobUri(bentleyConnectKey, projectGuid.ToString(), "PW_SYNC_SNAPSHOT_DELTA", null);
        }

        /// <summary>
        /// Pairs the before and after permissions of one participant so the JSON for a modified
        /// entry holds both.
        /// </summary>
        internal class UpdatedUserPermissionsWithMembership
        {
            public UserPermissionsWithMembership NewPermissions { get; set; }

            public UserPermissionsWithMembership OldPermissions { get; set; }
        }
    }
}
