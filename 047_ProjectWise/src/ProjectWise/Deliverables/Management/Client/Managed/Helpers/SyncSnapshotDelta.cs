/*
 * Collects participant changes for a project and writes them as one JSON document to a settings
 * blob whose URI comes from the repository's GetSettingsBlobUri operation. Added and modified
 * participants are keyed by email, and deleted ones are listed by email. A modified entry holds
 * both the new and the old permissions. Save stamps SaveDate first and then serializes the whole
 * object, so the blob also records when it was written.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BTSTypes;
using Microsoft.WindowsAzure.Storage.Blob;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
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
			var participant = new UpdatedUserPermissionsWithMembership()
			{
				NewPermissions = newPermissions,
				OldPermissions = oldPermissions,
			};
			// Dictionary.Add throws ArgumentException if the same email is recorded as modified
			// twice.
			ParticipantsModified.Add(userEmail, participant);
		}

		internal class UpdatedUserPermissionsWithMembership
		{
			public UserPermissionsWithMembership NewPermissions { get; set; }
			public UserPermissionsWithMembership OldPermissions { get; set; }
		}

		internal void Save(ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
		{
			var baseUri = GetSettingsUri(context, wsgClient, bentleyConnectKey, projectGuid);
			// Set before serialization so the timestamp, in local time, is included in the JSON.
			SaveDate = DateTime.Now;
			var bb = new CloudBlockBlob(baseUri)
			{
				Properties = {ContentType = "application/json"}
			};
			// Null and default-valued members are omitted and names are camel-cased; empty
			// collections are not null, so they still serialize as empty arrays.
			var settings = new JsonSerializerSettings()
			{
				DefaultValueHandling = DefaultValueHandling.Ignore,
				ContractResolver = new CamelCasePropertyNamesContractResolver(),
				NullValueHandling = NullValueHandling.Ignore,

			};
			string jsonString = JsonConvert.SerializeObject(this, settings);
			// Disposing the writer closes the blob stream, which completes the upload; the blob is
			// only written once the using block ends.
			using (var stream = new StreamWriter(bb.OpenWrite()))
			{
				stream.Write(jsonString);
			}
		}

		private static Uri GetSettingsUri(ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
		{
			context.Log("Client.Operations.GetSettingsBlobUri ({0}, {1})", bentleyConnectKey, projectGuid);
			return wsgClient.Operations.GetSettingsBlobUri(
				bentleyConnectKey,
				projectGuid.ToString(),
				"PW_SYNC_SNAPSHOT_DELTA");
		}
	}
}
