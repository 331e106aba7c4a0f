/*
 * Keeps a per-project record of synced users and participants as a JSON blob in Azure storage, and
 * uses it to relate current project participants to the state last recorded. LoadAsync resolves
 * the blob URI through the repository client, downloads the text and passes it to FromJson, which
 * rebuilds UsersTracked with lower-cased keys; Save writes the serialized instance back to the
 * same URI after the old-state object has saved. Convert registers each current participant in a
 * MergedParticipantState and matches it against UsersTracked through FindOriginalSyncState, whose
 * two lazily built lookup maps are cached on the instance; CollectRemoved then uses that same
 * state to list tracked users that were not seen.
 */
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using System.Collections.Generic;
using Microsoft.WindowsAzure.Storage.Blob;
using System.Threading.Tasks;
using System.IO;
using BTSTypes;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Serialization;
using System.Linq;
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    ///     Represents a Sync Snapshot, stored as JSON metadata of the project.
    /// 
    ///     CAUTION: The JsonConstructorAttribute is used when instantiating an existing snapshot from the JSON blob. Therefore, every time we introduce
    ///     new properties, they must be circumvented when instantiating a SyncSnapshot in that constructor; otherwise, their initializers will run and
    ///     behave as if they are empty.
    /// </summary>
    internal class SyncSnapshot
    {
        /// <summary>
        /// Compared against the stored Version by GetStatus; an exact string match is reported as
        /// Current without parsing.
        /// </summary>
        internal const string CURRENT_VERSION = "4.1.2";
        [JsonIgnore]
        private Dictionary<string, string> m_accountUriToEmail;
        [JsonIgnore]
        private Dictionary<string, string> m_portalEmailToPWEmail;
        [JsonIgnore]
        public bool IsMissing = false;

        /// <summary>
        /// During deserialization we need to do a lot of fix-ups that depend on properties TransmittalConstructor and SnapshotConstructor. The deserialization sometimes
        /// runs before these are set. Making the constructor allows us to ensure these fix-ups always happen before the caller gets to use the instance.
        /// </summary>
        [JsonConstructor]
        protected internal SyncSnapshot()
        {
            // These defaults are what a deserialized snapshot keeps for any property absent from
            // the JSON, so a blob with no version field reads as CURRENT_VERSION and missing
            // dictionaries come back empty rather than null.
            Version = CURRENT_VERSION;
            UsersTracked = new Dictionary<string, UserPermissionsWithMembership>();
            Participants = new Dictionary<string, ProjectWiseParticipant>();
        }

        public SyncSnapshot(bool isMissing)
        {
            // Leaves Version, UsersTracked and Participants null; Exists and GetStatus treat such
            // an instance as missing, so the snapshot data is not consulted for it.
            IsMissing = isMissing;
        }

        public string Version { get; set; }
        public Dictionary<string, UserPermissionsWithMembership> UsersTracked { get; private set; }
        public Dictionary<string, ProjectWiseParticipant> Participants { get; private set; }

        internal virtual async Task Save(ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid, SyncSnapshotOldState snapshotState)
        {
            // The factory resolves the settings URI and builds a blob marked as JSON; it runs once
            // here on the thread pool and is also handed to SaveState so that call can create
            // blobs of its own.
            Func<CloudBlockBlob> createBlob = () =>
            {
                var settingsUri = GetSettingsUri(context, wsgClient, bentleyConnectKey, projectGuid);

                context.Log("Instantiating cloud blob");
                CloudBlockBlob bb = new CloudBlockBlob(settingsUri);
                bb.Properties.ContentType = "application/json";
                return bb;
            };
            CloudBlockBlob cloudBlockBlob = await Task.Run(createBlob).ConfigureAwait(false);

            context.Log("Saving state");
            // The old state is saved before this snapshot is written over the same blob URI.
            await snapshotState.SaveState(cloudBlockBlob, createBlob).ConfigureAwait(false);

            string content = Serialize();

            context.Log("System.IO.StreamWriter (bb.OpenWrite)");
            // Disposing the writer at the end of the using block flushes and closes this blob
            // stream, which completes the upload; the content is not stored until then.
            Stream openWriteStream = await cloudBlockBlob.OpenWriteAsync().ConfigureAwait(false);
            using (StreamWriter jsonWriter = new StreamWriter(openWriteStream))
            {
                context.Log("jsonWriter.WriteAsync ()");
                await jsonWriter.WriteAsync(content).ConfigureAwait(false);
            }
            context.Log("Finished SyncSnapshot.Save");

        }

        protected string Serialize()
        {
            // Property names are written in camel case, and null or default-valued members are
            // left out, which keeps the blob small; on reading, those members keep the values set
            // by the JSON constructor.
            var settings = new JsonSerializerSettings {
                DefaultValueHandling = DefaultValueHandling.Ignore,
                ContractResolver = new CamelCasePropertyNamesContractResolver(),
                NullValueHandling = NullValueHandling.Ignore
            };

            string content = JsonConvert.SerializeObject(this, settings);
            return content;
        }

        internal static SyncSnapshot CreateEmpty()
        {
            return new SyncSnapshot();
        }

        internal static SyncSnapshot Load(ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
        {
            // Runs LoadAsync on the thread pool and blocks the caller until it finishes; any
            // exception surfaces wrapped in an AggregateException.
            return Task.Run(() => LoadAsync(context, wsgClient, bentleyConnectKey, projectGuid)).Result;
        }

        internal static async Task<SyncSnapshot> LoadAsync(ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
        {
            System.Uri settingsUri = GetSettingsUri(context, wsgClient, bentleyConnectKey, projectGuid);

            // No URI means there is nowhere to look, reported as null, which GetStatus maps to
            // None, as opposed to Missing below.
            if (null == settingsUri)
            {
                return null;
            }

            CloudBlockBlob bb = new CloudBlockBlob(settingsUri);

            // A project whose blob was never written gets a placeholder flagged as missing instead
            // of an empty snapshot, so callers can tell the two apart.
            if (!bb.Exists())
            {
                return new SyncSnapshot(true);
            }

            bb.Properties.ContentType = "application/json";

            context.Log("CloudBlockBlob.DownloadTextAsync ({0})", settingsUri);
            context.Log("bb.DownloadTextAsync ({0})", settingsUri);

            string json = await bb.DownloadTextAsync().ConfigureAwait(false);

            SyncSnapshot result = FromJson(context, json);
            return result;
        }

        internal static SyncSnapshot FromJson(ILogContext context, string json)
        {
            // JSON.DeserializeObject converts JSon in a JObject. To retrieve a strong type we need to specify the type.                
            SyncSnapshot snapshot;
            try
            {
                // Malformed JSON raises JsonReaderException, which is logged and turned into
                // InvalidSyncSnapshotException; a JSON text of null yields a null snapshot,
                // returned as null below.
                object x = JsonConvert.DeserializeObject(json, typeof(SyncSnapshot));
                snapshot = x as SyncSnapshot;

            }
            catch (JsonReaderException ex)
            {
                context.Log(ex.ToString());
                throw new InvalidSyncSnapshotException();
            }
        
            if (snapshot == null)
            {
                return null;
            }

            var users = snapshot.UsersTracked;
            // Rebuilds the dictionary with lower-cased keys so later lookups that lower-case the
            // email will match; when two keys differ only in case, such as "Ann" and "ann", the
            // first one read is kept and the other dropped.
            snapshot.UsersTracked = new Dictionary<string, UserPermissionsWithMembership>(users.Count);
            foreach (var user in users)
            {
                var key = user.Key.ToLower();
                if (!snapshot.UsersTracked.ContainsKey(key))
                {
                    snapshot.UsersTracked[key] = user.Value;
                }
            }
            return snapshot;
        }

        private static System.Uri GetSettingsUri(ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid)
        {
            context.Log("Client.Operations.GetSettingsBlobUri ({0}, {1})", bentleyConnectKey, projectGuid);
            // Every snapshot operation reads and writes the blob the repository returns for this
            // key, project and the fixed name PW_SYNC_SNAPSHOT.
            var settingsUri = wsgClient.Operations.GetSettingsBlobUri(bentleyConnectKey, projectGuid.ToString(), "PW_SYNC_SNAPSHOT", null);
            return settingsUri;
        }

        private void EnsureEmailMapsCached()
        {
            if (m_accountUriToEmail == null)
            {
                m_accountUriToEmail = CreateUriToEmailMap();
            }
            if (m_portalEmailToPWEmail == null)
            {
                // Entries whose portal email equals their key are skipped, since a direct key
                // lookup already finds them; keys of this map are lower-cased to match the
                // lower-cased email used in FindOriginalSyncState.
                m_portalEmailToPWEmail = UsersTracked.Where(u => !string.IsNullOrEmpty(u.Value.PortalEmail) && !u.Value.PortalEmail.Equals(u.Key)).ToDictionary(u => u.Value.PortalEmail.ToLower(), u => u.Key);
            }
        }

        /// <summary>
        /// Looks up a user in three steps: by account URI, then by lower-cased email for entries
        /// that have no AccountUri, then by portal email. When the match comes from the URI or
        /// portal-email step, email is rewritten to the tracked key, so callers get back the
        /// address the snapshot knows the user by; null means no match.
        /// </summary>
        internal UserPermissionsWithMembership FindOriginalSyncState(string accountUri, ref string email)
        {
            EnsureEmailMapsCached();

            // URI keys are compared case-sensitively; a hit returns immediately, even if the email
            // passed in differs from the tracked key.
            if (accountUri != null && m_accountUriToEmail.ContainsKey(accountUri))
            {
                email = m_accountUriToEmail[accountUri];
                return UsersTracked[email];
            }

            // The caller must pass a non-null email when the URI step misses, since it is
            // lower-cased here.
            var emailKey = email.ToLower();
            if (UsersTracked.ContainsKey(emailKey))
            {
                var originalSyncState = UsersTracked[emailKey];
                //avoid existing users who's emails are already the portal email
                //originalSyncState with no account uri are loaded from previous versions of package.json: it more likely that they are server user
                if (string.IsNullOrEmpty(originalSyncState.AccountUri))
                {
                    // An entry found by email that does have an AccountUri is not returned here:
                    // its URI did not match above, so it is left to the portal-email step.
                    return originalSyncState;
                }
            }
            //Find the email reflected by this user's portal account
            if (m_portalEmailToPWEmail.ContainsKey(emailKey))
            {
                string pwEmail = m_portalEmailToPWEmail[emailKey];
                if (UsersTracked.ContainsKey(pwEmail))
                {
                    // For example, a portal email "p" recorded on tracked key "k" turns an
                    // incoming email "P" into "k" and returns the entry for "k".
                    email = pwEmail;
                    return UsersTracked[pwEmail];
                }
            }
            return null;

        }

        private Dictionary<string, string> CreateUriToEmailMap()
        {
            return UsersTracked.Where(u => !string.IsNullOrEmpty(u.Value.AccountUri)).ToDictionary(u => u.Value.AccountUri, u => u.Key);
        }

        internal void AddUser(PWTrInternalPerson participant)
        {
            // An explicitly added participant supplies its own current permissions; otherwise the
            // permissions from its last snapshot are carried forward, and a participant with
            // neither is not tracked.
            var permissions = participant.ExplicitlyAdded ? (InternalUserPermissions)participant : participant.LastSnapshot;
            if (permissions == null)
            {
                return;
            }
            var userPermissions = new UserPermissionsWithMembership(permissions, participant.PartOf, participant.OriginalRole, participant.ExplicitlyAdded, participant.ExternalID, participant.AccountUri, participant.PortalEmail);
            // Keys are lower-cased to agree with FromJson and FindOriginalSyncState; an existing
            // entry for the same email is replaced.
            UsersTracked[participant.Email.ToLower()] = userPermissions;
            //invalidate email maps
            m_accountUriToEmail = null;
        }

        internal static SnapshotStatus GetStatus(SyncSnapshot snapshot)
        {
            if (snapshot == null) return SnapshotStatus.None;
            if (snapshot.IsMissing) return SnapshotStatus.Missing;
            if (snapshot.Version == CURRENT_VERSION) return SnapshotStatus.Current;

            var version = ParseVersion(snapshot.Version);
            // Any part that is not an integer, such as in "4.x", makes the version unreadable,
            // reported as Corrupt.
            if (version == null) return SnapshotStatus.Corrupt;

            var currentVersion = ParseVersion(CURRENT_VERSION);
            if (currentVersion == null) return SnapshotStatus.Corrupt;

            for (var i = 0; i < version.Length && i < currentVersion.Length; i++)
            {
                if (version[i] > currentVersion[i])
                {
                    return SnapshotStatus.Newer;
                }
                if (version[i] < currentVersion[i])
                {
                    return SnapshotStatus.Outdated;
                }
            }
            if (version.Length > currentVersion.Length)
            {
                return SnapshotStatus.Newer;
            }
            if (version.Length < currentVersion.Length)
            {
                return SnapshotStatus.Outdated;
            }
            return SnapshotStatus.Current;
        }

        /// <summary>
        /// Checks the necessary propeties to determine if the participant was a super admin when the package was last published.
        /// </summary>
        internal static PWTrParticipant ConvertParticipant(KeyValuePair<string, ProjectWiseParticipant> participant, MergedParticipantState state)
        {
            // A user counts as a super admin only when a merge state is given and Convert recorded
            // this participant key in it; that grants admin and view-package rights on top of the
            // stored flags.
            var isSuperAdmin = state != null && participant.Value.Type == ProjectWiseParticipantType.User && state.IsSuperAdmin(participant.Key);
            return new PWTrParticipant
            {
                Key = participant.Key,
                IsAdmin = participant.Value.IsAdmin || isSuperAdmin,
                IsRightPublishTransmittal = participant.Value.IsRightPublishTransmittal,
                IsRightReceiveSubmittal = participant.Value.IsRightReceiveSubmittal,
                IsRightViewPackage = participant.Value.IsRightViewPackage || isSuperAdmin,
                IsRightReviewAnswer = participant.Value.IsRightReviewAnswer,
                Name = participant.Value.Label,
                Type = participant.Value.Type,
                OriginalState = participant.Value.OriginalState,
                Role = participant.Value.Role,
                OriginalRole = participant.Value.OriginalRole,
                ExplicitlyAdded = participant.Value.ExplicitlyAdded,
            };
        }

        private static int[] ParseVersion(string version)
        {
            // Splits on dots and parses each part as an int; a single non-numeric part makes the
            // whole result null.
            var versionStrings = version.Split('.');
            var result = new List<int>(versionStrings.Length);
            int value;
            foreach (var item in versionStrings)
            {
                if (!int.TryParse(item, out value))
                {
                    return null;
                }
                result.Add(value);
            }
            return result.ToArray();
        }

        internal void AddParticipant(PWTrParticipant participant)
        {
            // Name is required because it is stored as the participant's label.
            if (string.IsNullOrEmpty(participant.Name))
            {
                throw new System.ArgumentException("Missing project participant name");
            }
            // Participants are keyed by participant key, so adding the same key again replaces the
            // earlier entry.
            Participants[participant.Key] = new ProjectWiseParticipant(participant, participant.Type, participant.Name, participant.OriginalState, participant.Role, participant.OriginalRole, participant.ExplicitlyAdded);
        }

        internal ICollection<string> CollectRemoved(MergedParticipantState state)
        {
            // A tracked user counts as still present when the state has seen either its AccountUri
            // or its email key; all other keys are returned as removed.
            return UsersTracked.Where(u => !state.IsAdded(u.Value.AccountUri, u.Key)).Select(u => u.Key).ToList();
        }

        /// <summary>
        /// Collects the account URIs, emails and super-admin participant keys met while converting
        /// the current participant list, for later use by CollectRemoved and ConvertParticipant.
        /// </summary>
        public class MergedParticipantState
        {

            public void AddUser(string uri, string email)
            {
                // Null values are skipped, so a user with no URI and no email leaves no trace
                // here.
                if (uri != null)
                {
                    m_uris.Add(uri);
                }
                if (email != null)
                {
                    m_emails.Add(email);
                }
            }

            internal bool IsAdded(string accountUri, string email)
            {
                // Empty values never count as a match, even if an empty string was added.
                if (!string.IsNullOrEmpty(accountUri) && m_uris.Contains(accountUri))
                {
                    return true;
                }

                if (!string.IsNullOrEmpty(email) && m_emails.Contains(email))
                {
                    return true;
                }

                return false;
            }
            public void AddSuperAdmin(string participantKey)
            {
                m_superAdminList.Add(participantKey);
            }

            public bool IsSuperAdmin(string participantKey)
            {
                return m_superAdminList.Contains(participantKey);
            }

            private HashSet<string> m_uris = new HashSet<string>();
            /// <summary>
            /// Emails match regardless of case, whereas the URI set above uses the default
            /// case-sensitive comparison.
            /// </summary>
            private HashSet<string> m_emails = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            //this list contains particiapnt instances and not email or uri because the snapshot user object dont contain this information
            private HashSet<string> m_superAdminList = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        }

        internal static PWTrInternalPerson Convert(string projectManager, SyncSnapshot snapshot, ProjectParticipant savedUser, MergedParticipantState state, string currentUserEmail)
        {
            // The profile email is preferred; the account email is used only when the participant
            // has no user info.
            string savedUserEmail = savedUser.UserInfo != null ? savedUser.UserInfo.Email : savedUser.AccountEmail;
            bool isCurrentUser = !string.IsNullOrEmpty(currentUserEmail) && currentUserEmail.Equals(savedUserEmail, StringComparison.InvariantCultureIgnoreCase);
            var result = new PWTrInternalPerson
            {
                Id = savedUser.Id,
                IsAdmin = ProjectParticipantRole.Admin == savedUser.Role,
                IsRightPublishTransmittal = savedUser.CanIssue,
                IsRightReceiveSubmittal = savedUser.CanReceive,
                IsRightReviewAnswer = savedUser.CanReviewAnswer,
                IsRightViewPackage = true, // the publisher is blocked before the transmittal conversion if this is false
                IsProjectManager = savedUserEmail != null && savedUserEmail.Equals(projectManager, StringComparison.InvariantCultureIgnoreCase),
                Email = savedUserEmail,
                Name = savedUser.UserInfo == null ? "" : savedUser.UserInfo.FirstName,
                Surname = savedUser.UserInfo == null ? "" : savedUser.UserInfo.LastName,
                OrganizationName = savedUser.UserInfo == null ? "" : savedUser.UserInfo.OrganizationName,
                RoleTitle = savedUser.RoleTitle,
                ExplicitlyAdded = false, // defaults to false. If we can't load a snapshot, later calls to convert will revert this to true
                AccountUri = savedUser.AccountUri
            };
            if (state != null)
            {
                //If savedUserEmail is null and there's no account uri, it's an anonymous user
                state.AddUser(savedUser.AccountUri, savedUserEmail);
            }
            var originalEmail = savedUserEmail;
            // The lookup is skipped when there is no usable snapshot or no email, and both cases
            // are treated like a first-time user.
            var lastStateSnapshot = !Exists(snapshot) || savedUserEmail == null ? null : snapshot.FindOriginalSyncState(savedUser.AccountUri, ref originalEmail);
            //the lastStateSnapshot includes a snapshot for the user, retrieve it
            if (lastStateSnapshot == null)
            {
                result.ExplicitlyAdded = true;
                return result; // no previous snapshot, we can't know if the current user is an explicit participant
            }
            // The email is switched to the key the snapshot tracks the user under, and the email
            // seen now is kept as PortalEmail; because that comparison is case-sensitive, a URI
            // match on a lower-cased key with a mixed-case current email also sets PortalEmail.
            result.Email = originalEmail;
            result.LastSnapshot = lastStateSnapshot;
            result.OriginalRole = lastStateSnapshot.OriginalRole;
            result.ExplicitlyAdded = lastStateSnapshot.ExplicitlyAdded;
            result.ExternalID = lastStateSnapshot.ExternalID;
            if (savedUserEmail != originalEmail)
            {
                result.PortalEmail = savedUserEmail;
            }

            // A user the snapshot shows as implicit but without view-package rights is promoted to
            // explicit.
            if (!result.ExplicitlyAdded && !lastStateSnapshot.IsRightViewPackage)
            {
                result.ExplicitlyAdded = true;
            }

            if (savedUserEmail != originalEmail && state != null)
            {
                //We already added for uri. Adding email here propose is to avoid update the AccountUri of the snapshot pw_email, which is used to map to a portal email
                state.AddUser(null, originalEmail);

            }
            // A change in admin status is acted on only for the current user, who then gets
            // super-admin status for every participant listed in the snapshot's PartOf.
            if (lastStateSnapshot.IsAdmin != result.IsAdmin && state != null)
            {
                if (isCurrentUser)
                {
                    //the user is the project owner and changed his isAdmin permission
                    lastStateSnapshot.PartOf.ForEach(state.AddSuperAdmin);
                }
            }

            return result;
        }

        internal static bool Exists(SyncSnapshot snapshot)
        {
            // Null and placeholder instances from a missing blob both count as absent.
            return snapshot != null && !snapshot.IsMissing;
        }

        public PWTrInternalPerson CreateRemoved(string email)
        {
            // With no account URI the lookup starts at the email step.
            return CreateRemoved(null, email);
        }

        public PWTrInternalPerson CreateRemoved(string accountUri, string email)
        {
            // May rewrite email to the snapshot's key for this user, so the removed person carries
            // the tracked address; the earlier permissions are kept in LastSnapshot while every
            // current right is set to false.
            var snapshotPermissions = FindOriginalSyncState(accountUri, ref email);
            return new PWTrInternalPerson
            {
                IsAdmin = false,
                IsRightPublishTransmittal = false,
                IsRightReceiveSubmittal = false,
                IsRightViewPackage = false,
                IsProjectManager = false,
                IsRightReviewAnswer = false,
                Email = email,
                LastSnapshot = snapshotPermissions,
                ExplicitlyAdded = false,
                ExternalID = snapshotPermissions == null ? null : snapshotPermissions.ExternalID,
                AccountUri = accountUri
            };
        }
    }
}
