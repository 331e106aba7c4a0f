/*
 * Stores and reads back, per project, a JSON record of users and participants as they stood at the
 * last synchronization, so later runs can tell who was added, changed or removed. LoadAsync gets a
 * blob URI from the repository, deserializes the JSON, lower-cases user keys and links each
 * tracked user to the snapshot's project id. Save hands the old blob text to a
 * SyncSnapshotOldState and then uploads the new JSON. Convert, CreateRemoved and CollectRemoved
 * compare current participants with tracked users through FindOriginalSyncState, and a
 * MergedParticipantState collects what a round of conversions saw.
 */
using Azure.Storage.Blobs;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using PWTrParticipant = Bentley.Deliverables.Gateway.TransmittalTypes.PWTrParticipant;

namespace Bentley.Deliverables.Gateway.Helpers
{
    class SyncSnapshot
    {
        /// <summary>
        /// Each new snapshot is stamped with this value, and GetStatus compares it with the version
        /// read from storage.
        /// </summary>
        internal const string CURRENT_VERSION = "4.2.0";

  
        /// <summary>
        /// The deserializer uses this constructor. Creating both dictionaries here means JSON that
        /// lacks either property still yields empty dictionaries rather than null. A Version
        /// present in the JSON replaces the current one.
        /// </summary>
        [JsonConstructor]
        protected internal SyncSnapshot()
        {
            Version = CURRENT_VERSION;
            UsersTracked = new Dictionary<string, UserPermissionsWithMembership>();
            Participants = new Dictionary<string, ProjectWiseParticipant>();
        }

        /// <summary>
        /// isMissing marks a snapshot that stands for a blob not found in storage; Exists and
        /// GetStatus treat such a snapshot as absent.
        /// </summary>
        public SyncSnapshot( Guid linkedProjectId, bool isMissing )
            : this()
        {
            IsMissing = isMissing;
            LinkedProjectId = linkedProjectId;
        }

        public string Version { get; set; }

        public Guid LinkedProjectId { get; set; }

        public Dictionary<string, UserPermissionsWithMembership> UsersTracked { get; private set; }

        public Dictionary<string, ProjectWiseParticipant> Participants { get; private set; }

        /// <summary>
        /// The previous blob text must be captured by snapshotState before the upload overwrites
        /// it, so the caller can restore it by disposing snapshotState unless MarkFinished is
        /// called. getBlob is handed over so the restore can build a fresh client if its first
        /// write back fails.
        /// </summary>
        internal virtual async Task Save( ILogContext context, Repository wsgClient,
            string bentleyConnectKey, Guid projectGuid, SyncSnapshotOldState snapshotState )
        {
            Func<BlobClient> getBlob = () =>
            {
                var blobUri = GetSettingsUri( context, wsgClient, bentleyConnectKey, projectGuid );
                context.Log( "Instantiating cloud blob" );
                return new BlobClient( blobUri );
            };
            // Resolving the URI and building the client run on a thread-pool thread, because
            // GetSettingsUri is a synchronous call.
            var bb = await Task.Run( getBlob ).ConfigureAwait( false );

            context.Log( "Saving state" );
            // save previous snapshot in case we need to restore it in an exception situation
            await snapshotState.SaveState( bb, getBlob ).ConfigureAwait( false );

            // Serialize the contents of the synchronization snapshot. 
            string serializedSnapshotContents = Serialize();

            // And then actually dump it into the JSON cloud blob settings we retrieved earlier
            context.Log( "SyncSnapshot.WriteStringToBlobAsync" );
            await WriteStringToBlobAsync( bb, serializedSnapshotContents ).ConfigureAwait( false );
            context.Log( "Finished SyncSnapshot.Save" );
        }

        /// <summary>
        /// Uploads the text as UTF-8 and replaces whatever the blob held.
        /// </summary>
        internal static async Task WriteStringToBlobAsync( BlobClient bb, string content )
        {
            using (var jst = new MemoryStream( Encoding.UTF8.GetBytes( content ) ) )
            {
                await bb.UploadAsync( jst, overwrite: true ).ConfigureAwait( false );
            }
        }

        /// <summary>
        /// Property names are written in camelCase, and null or default values are left out. For
        /// example, a LinkedProjectId of Guid.Empty or a false ExplicitlyAdded does not appear.
        /// Members marked JsonIgnore, such as IsMissing and the cached maps, are not written.
        /// </summary>
        protected string Serialize()
        {
            var settings = new JsonSerializerSettings
            {
                DefaultValueHandling = DefaultValueHandling.Ignore,
                ContractResolver = new CamelCasePropertyNamesContractResolver(),
                NullValueHandling = NullValueHandling.Ignore
            };
            return JsonConvert.SerializeObject( this, settings );
        }

        /// <summary>
        /// Returns a present but empty snapshot: Exists returns true, and no user has an earlier
        /// state to compare against.
        /// </summary>
        internal static SyncSnapshot CreateEmpty( Guid linkedProjectId )
        {
            return new SyncSnapshot( linkedProjectId, isMissing: false );
        }

        internal static SyncSnapshot Load( ILogContext context, Repository wsgClient,
            string bentleyConnectKey, Guid projectGuid, Guid linkedProjectId )
        {
            // Synchronous wrapper that runs LoadAsync on the thread pool and blocks on its result;
            // any exception arrives wrapped in an AggregateException.
            return Task.Run( async () =>
            {
                return await LoadAsync( context, wsgClient, bentleyConnectKey, projectGuid, linkedProjectId ).ConfigureAwait( false );
            } ).Result;
        }

        /// <summary>
        /// Reads the whole blob content as text; StreamReader defaults to UTF-8, which matches
        /// WriteStringToBlobAsync.
        /// </summary>
        internal static async Task<string> DownloadTextAsync( BlobClient bb )
        {
            var result = await bb.DownloadAsync().ConfigureAwait( false );

            using (var sr = new StreamReader( result.Value.Content ) )
            {
                return sr.ReadToEnd();
            }
        }

        /// <summary>
        /// Returns null when no URI is available, which GetStatus reports as None. Returns a
        /// snapshot flagged as missing when the blob does not exist.
        /// </summary>
        internal static async Task<SyncSnapshot> LoadAsync( ILogContext context, Repository wsgClient,
            string bentleyConnectKey, Guid projectGuid, Guid linkedProjectId )
        {
            var blobUri = GetSettingsUri( context, wsgClient, bentleyConnectKey, projectGuid );
            if (null == blobUri)
            {
                return null;
            }

            var bb = new BlobClient( blobUri );

            if (!bb.Exists())
            {
                return new SyncSnapshot( linkedProjectId, isMissing: true );
            }

            context.Log( "CloudBlockBlob.DownloadTextAsync ({0})", blobUri.GetLeftPart( UriPartial.Path ) );
            context.Log( "bb.DownloadTextAsync ({0})", blobUri.GetLeftPart( UriPartial.Path ) );
            var contents = await DownloadTextAsync( bb ).ConfigureAwait( false );
            var result = FromJson( context, contents );
            // Serialize leaves out a LinkedProjectId of Guid.Empty, so a stored snapshot without
            // one takes the id of the project being loaded.
            if (result.LinkedProjectId == Guid.Empty)
            {
                result.LinkedProjectId = linkedProjectId;
            }
            // ExternalProjectId is not serialized, so each user has to be linked to the snapshot
            // after loading. Without this, GetExternalId returns null for any non-empty project
            // id.
            foreach (var m in result.UsersTracked)
            {
                m.Value.Initialize( result );
            }
            return result;
        }

        /// <summary>
        /// A malformed document is logged and reported as InvalidSyncSnapshotException; JSON that
        /// deserializes to null gives null.
        /// </summary>
        internal static SyncSnapshot FromJson( ILogContext context, string json )
        {
            SyncSnapshot deserializedObj;
            try
            {
                deserializedObj = JsonConvert.DeserializeObject( json, typeof( SyncSnapshot ) ) as SyncSnapshot;
            }
            catch (JsonReaderException ae)
            {
                context.Log( ae.ToString() );
                throw new InvalidSyncSnapshotException();
            }

            if (deserializedObj == null)
            {
                return null;
            }

            // fix case sensitivity in users tracked
            var usersTracked = deserializedObj.UsersTracked;
            deserializedObj.UsersTracked = new Dictionary<string, UserPermissionsWithMembership>( usersTracked.Count );
            foreach (var m in usersTracked)
            {
                var key = m.Key.ToLower();
                if (!deserializedObj.UsersTracked.ContainsKey( key ))
                {
                    deserializedObj.UsersTracked[key] = m.Value;
                }
            }
            return deserializedObj;
        }

        /// <summary>
        /// Asks the repository for the settings blob URI stored for this connection key and project
        /// under the name PW_SYNC_SNAPSHOT.
        /// </summary>
        private static Uri GetSettingsUri( ILogContext context, Repository wsgClient, string bentleyConnectKey, Guid projectGuid )
        {
            context.Log( "Client.Operations.GetSettingsBlobUri ({0}, {1})", bentleyConnectKey, projectGuid );
            return wsgClient.Operations.GetSettingsBlobUri( bentleyConnectKey, projectGuid.ToString(), "PW_SYNC_SNAPSHOT", null );
        }

        /// <summary>
        /// Builds the two lookup maps on first use and keeps them until they are cleared; AddUser
        /// clears only the account URI map.
        /// </summary>
        private void EnsureEmailMapsCached()
        {
            if (m_accountUriToEmail == null)
            {
                m_accountUriToEmail = CreateUriToEmailMap();
            }

            if (m_portalEmailToPWEmail == null)
            {
                // Maps each lower-cased portal email to the tracked key of its user, skipping
                // users whose portal email is empty or equal to their key. When several users
                // share a portal email, the key of the first one in its group is used.
                m_portalEmailToPWEmail = (
                    from u in this.UsersTracked
                    where !string.IsNullOrEmpty( u.Value.PortalEmail ) && !u.Value.PortalEmail.Equals( u.Key )
                    select new { u.Key, value = u.Value.PortalEmail.ToLower() } ).GroupBy( u => u.value ).ToDictionary( g => g.Key, g => g.First().Key );
            }
        }

        [JsonIgnore]
        private Dictionary<string, string> m_accountUriToEmail;

        [JsonIgnore]
        private Dictionary<string, string> m_portalEmailToPWEmail;

        /// <summary>
        /// Finds a user's tracked state in three steps and returns null if none applies. First, a
        /// known account URI wins and rewrites email to the tracked key. Next, the lower-cased
        /// email matches only an entry without an account URI, so an entry tied to another account
        /// is not reused. Last, email is tried as a portal email and, on a hit, becomes the tracked
        /// key. Example: with "j@pw" tracked under portal email "j@portal", a null URI and
        /// "J@Portal" return that entry and set email to "j@pw". email must not be null when the
        /// URI misses.
        /// </summary>
        internal UserPermissionsWithMembership FindOriginalSyncState( string accountUri, ref string email )
        {
            EnsureEmailMapsCached();

            if (accountUri != null && m_accountUriToEmail.ContainsKey( accountUri ))
            {
                email = m_accountUriToEmail[accountUri];
                return UsersTracked[email];
            }

            string emailLowerCase = email.ToLower();
            if (UsersTracked.ContainsKey( emailLowerCase ))
            {
                var result = UsersTracked[emailLowerCase];
                if (string.IsNullOrEmpty( result.AccountUri ))
                {
                    return result;
                }
            }

            if (m_portalEmailToPWEmail.ContainsKey( emailLowerCase ))
            {
                var alternateEmail = m_portalEmailToPWEmail[emailLowerCase];
                if (UsersTracked.ContainsKey( alternateEmail ))
                {
                    email = alternateEmail;
                    return UsersTracked[alternateEmail];
                }
            }

            return null;
        }

        /// <summary>
        /// Maps account URI to tracked key for users that have a URI. If two users share a URI,
        /// ToDictionary throws ArgumentException.
        /// </summary>
        private Dictionary<string, string> CreateUriToEmailMap()
        {
            return this.UsersTracked.Where( u => !string.IsNullOrEmpty( u.Value.AccountUri ) ).ToDictionary( u => u.Value.AccountUri, u => u.Key );
        }

        /// <summary>
        /// Records the state to compare against next time: the participant itself when explicitly
        /// added, otherwise its previous snapshot; when neither exists, nothing is recorded. The
        /// key is the lower-cased email and replaces any earlier entry.
        /// </summary>
        internal void AddUser( PWTrInternalPerson participant )
        {
            var participantState = participant.ExplicitlyAdded ? participant : participant.LastSnapshot;
            if (participantState == null)
            {
                return;
            }
            var ps = new UserPermissionsWithMembership( LinkedProjectId, participantState, participant.PartOf, participant.OriginalRole,
                participant.ExplicitlyAdded, participant.ExternalID, participant.AccountUri, participant.PortalEmail );
            UsersTracked[participant.Email.ToLower()] = ps;
            m_accountUriToEmail = null; // force rebuild on next use
        }

        /// <summary>
        /// Classifies a snapshot for the caller. It is None when null, Missing when no blob was
        /// found, and Current when the version strings match exactly. It is Corrupt when a version
        /// part is not an integer. Otherwise it is Newer or Outdated, by comparing parts left to
        /// right.
        /// </summary>
        internal static SnapshotStatus GetStatus( SyncSnapshot snapshot )
        {
            if (snapshot == null)
            {
                return SnapshotStatus.None;
            }

            if (snapshot.IsMissing)
            {
                return SnapshotStatus.Missing;
            }

            if (snapshot.Version == CURRENT_VERSION)
            {
                return SnapshotStatus.Current;
            }

            // Example: "4.1.9" against "4.2.0" is equal at the first part and smaller at the
            // second, so the result is Outdated; "5.0" is Newer at the first part.
            int[] snapshotVersion = ParseVersion(snapshot.Version);
            if( snapshotVersion == null )
            {
                return SnapshotStatus.Corrupt;
            }

            int[] currentVersion = ParseVersion(CURRENT_VERSION);
            if( currentVersion == null )
            {
                return SnapshotStatus.Corrupt;
            }

            // Compare old snapshot version with current version
            // Adjust status according to delta between old and new versions
            for( int i = 0; i < snapshotVersion.Length && i < currentVersion.Length; i++ )
            {
                if( snapshotVersion[i] > currentVersion[i] )
                {
                    return SnapshotStatus.Newer;
                }

                if( snapshotVersion[i] < currentVersion[i] )
                {
                    return SnapshotStatus.Outdated;
                }
            }

            // any extra version parts beyond the version we're checking against make this snapshot newer
            if( snapshotVersion.Length > currentVersion.Length )
            {
                return SnapshotStatus.Newer;
            }
            else if( snapshotVersion.Length < currentVersion.Length )
            {
                return SnapshotStatus.Outdated;
            }

            // Reached when parts and lengths match but the strings differed, e.g. "04.2.0", which
            // parses to the same numbers.
            return SnapshotStatus.Current;
        }

        /// <summary>
        /// Collects, during a round of Convert calls, the account URIs and emails of participants
        /// seen, plus the keys of participants whose members get super-admin rights. URIs are
        /// compared exactly, while emails and keys ignore case.
        /// </summary>
        public class MergedParticipantState
        {
            public void AddUser( string uri, string email )
            {
                if (uri != null)
                {
                    m_uris.Add( uri );
                }
                if (email != null)
                {
                    m_emails.Add( email );
                }
            }

            /// <summary>
            /// Returns true when either the non-empty URI or the non-empty email was recorded;
            /// CollectRemoved uses this to decide who is still present.
            /// </summary>
            internal bool IsAdded( string accountUri, string email )
            {
                if (!string.IsNullOrEmpty( accountUri ) && m_uris.Contains( accountUri ))
                {
                    return true;
                }
#pragma warning disable 618
                if (!string.IsNullOrEmpty( email ) && m_emails.Contains( email ))
                {
                    return true;
                }
#pragma warning restore 618
                return false;
            }

            public void AddSuperAdmin( string participantKey )
            {
                m_superAdminList.Add( participantKey );
            }

            public bool IsSuperAdmin( string participantKey )
            {
                return m_superAdminList.Contains( participantKey );
            }

            private HashSet<string> m_uris = new HashSet<string>();
            private HashSet<string> m_emails = new HashSet<string>( StringComparer.OrdinalIgnoreCase );
            private HashSet<string> m_superAdminList = new HashSet<string>( StringComparer.OrdinalIgnoreCase );
        }
        /// <summary>
        /// Builds a transmittal participant from a stored one. Admin and view rights are forced on
        /// for a User-type participant whose key was marked super admin in state; the other flags
        /// are copied as stored.
        /// </summary>
        internal static PWTrParticipant ConvertParticipant( KeyValuePair<string, ProjectWiseParticipant> participant, MergedParticipantState state )
        {
            bool isSuperAdmin = state != null && participant.Value.Type == ProjectWiseParticipantType.User
                && state.IsSuperAdmin( participant.Key );
            return new PWTrParticipant
            {
                Key = participant.Key,
                IsAdmin = participant.Value.IsAdmin | isSuperAdmin,
                IsRightPublishTransmittal = participant.Value.IsRightPublishTransmittal,
                IsRightReceiveSubmittal = participant.Value.IsRightReceiveSubmittal,
                IsRightViewPackage = participant.Value.IsRightViewPackage | isSuperAdmin,
                IsRightReviewAnswer = participant.Value.IsRightReviewAnswer,
                Name = participant.Value.Label,
                Type = participant.Value.Type,
                OriginalState = participant.Value.OriginalState,
                Role = participant.Value.Role,
                OriginalRole = participant.Value.OriginalRole,
                ExplicitlyAdded = participant.Value.ExplicitlyAdded
            };
        }

        /// <summary>
        /// Splits on dots and parses each part as an integer. Any non-integer part, including the
        /// empty one in "4..2", makes the whole result null.
        /// </summary>
        private static int[] ParseVersion( string version )
        {
            // Version takes the format x.y.z where x,y,z are integers
            string[] parts = version.Split('.');
            var result = new System.Collections.Generic.List<int>(parts.Length);
            foreach( var part in parts )
            {
                int val;
                if( !Int32.TryParse( part, out val ) )
                {
                    return null;
                }
                result.Add( val );
            }

            return result.ToArray();
        }

        /// <summary>
        /// Stores or replaces the participant under its key; a participant without a name is
        /// rejected with ArgumentException.
        /// </summary>
        internal void AddParticipant( PWTrParticipant participant )
        {
            if (String.IsNullOrEmpty( participant.Name ))
            {
                throw new ArgumentException( "Missing project participant name", "participant" );
            }

            Participants[participant.Key] =
                new ProjectWiseParticipant( participant, participant.Type, participant.Name, participant.OriginalState, participant.Role,
                    participant.OriginalRole, participant.ExplicitlyAdded );
        }

        /// <summary>
        /// Lists the keys of tracked users that state saw neither by account URI nor by email, that
        /// is, users gone since the snapshot. state has to be filled by Convert first.
        /// </summary>
        internal ICollection<string> CollectRemoved( MergedParticipantState state )
        {
            return this.UsersTracked.Where( u => !state.IsAdded( u.Value.AccountUri, u.Key ) ).Select( u => u.Key ).ToList();
        }

        /// <summary>
        /// Turns a saved project participant into a PWTrInternalPerson and relates it to its
        /// snapshot state. The email comes from UserInfo when present, otherwise from AccountEmail.
        /// Admin follows the ProjectManager role, and view rights are set to true. When state is
        /// given, the participant is recorded there so CollectRemoved can later find who is gone.
        /// </summary>
        internal static PWTrInternalPerson Convert( Guid projectWiseProjectId, string projectManager, SyncSnapshot snapshot, ProjectParticipant savedUser,
            MergedParticipantState state, string currentUserEmail )
        {
            string email = savedUser.UserInfo == null ? savedUser.AccountEmail : savedUser.UserInfo.Email;

            bool isCurrentUser = !string.IsNullOrEmpty( currentUserEmail ) && currentUserEmail.Equals( email, StringComparison.InvariantCultureIgnoreCase );

            var savedParticipant = new PWTrInternalPerson
            {
                Id = savedUser.Id,
                IsAdmin = ProjectParticipantRole.ProjectManager == savedUser.Role,
                IsRightPublishTransmittal = savedUser.CanIssue,
                IsRightReceiveSubmittal = savedUser.CanReceive,
                IsRightReviewAnswer = savedUser.CanReviewAnswer,
                IsRightViewPackage = true,
                IsProjectManager = email != null && email.Equals( projectManager, StringComparison.InvariantCultureIgnoreCase ),
                Email = email,

                Name = savedUser.UserInfo == null ? "" : savedUser.UserInfo.FirstName,
                Surname = savedUser.UserInfo == null ? "" : savedUser.UserInfo.LastName,

                OrganizationName = savedUser.UserInfo == null ? "" : savedUser.UserInfo.OrganizationName,
                RoleTitle = savedUser.RoleTitle,
                ExplicitlyAdded = false,
                AccountUri = savedUser.AccountUri
            };

            if( state != null )
            {
                state.AddUser( savedUser.AccountUri, email );
            }

            string savedEmail = email;
            UserPermissionsWithMembership syncUser =
                Exists( snapshot ) && email != null ? snapshot.FindOriginalSyncState( savedUser.AccountUri, ref savedEmail ) : null;
            if (syncUser == null)
            {
                // something that isn't in the snapshot - don't try and detect modifications
                savedParticipant.ExplicitlyAdded = true;
                return savedParticipant;
            }

            // From here on, Email is the key the snapshot knows the user by. The address the
            // portal reported is kept as PortalEmail when it differs, e.g. portal "j@portal" found
            // under "j@pw".
            savedParticipant.Email = savedEmail;
            savedParticipant.LastSnapshot = syncUser;
            savedParticipant.OriginalRole = syncUser.OriginalRole;
            savedParticipant.ExplicitlyAdded = syncUser.ExplicitlyAdded;
            savedParticipant.ExternalID = syncUser.GetExternalId( projectWiseProjectId );
            if (email != savedEmail)
            {
                savedParticipant.PortalEmail = email;
            }

            // A user whose recorded state lacked view rights is treated as explicitly added.
            if (!savedParticipant.ExplicitlyAdded && !syncUser.IsRightViewPackage)
            {
                savedParticipant.ExplicitlyAdded = true;
            }

            // Also records the snapshot key, so CollectRemoved does not list this user as removed
            // under that key.
            if (email != savedEmail && state != null)
            {
                state.AddUser( null, savedEmail );
            }

            // When the current user's admin flag differs from the recorded state, every key in
            // that user's PartOf list is marked super admin, which ConvertParticipant turns into
            // admin and view rights.
            if (syncUser.IsAdmin != savedParticipant.IsAdmin && state != null && isCurrentUser)
            {
                syncUser.PartOf.ForEach( state.AddSuperAdmin );
            }

            return savedParticipant;
        }

        /// <summary>
        /// Returns false for null or for a snapshot that stands for a missing blob.
        /// </summary>
        internal static bool Exists( SyncSnapshot snapshot )
        {
            return snapshot != null && !snapshot.IsMissing;
        }

        /// <summary>
        /// Uses the snapshot's own project id and no account URI, so the lookup goes by email
        /// alone.
        /// </summary>
        public PWTrInternalPerson CreateRemoved( string email )
        {
            return CreateRemoved( LinkedProjectId, null, email );
        }

        /// <summary>
        /// Builds a participant with every right off for a user who is no longer present, attaching
        /// the recorded state when one is found. FindOriginalSyncState may replace email with the
        /// snapshot key, and the external id is set only when savedProjectId matches the recorded
        /// project.
        /// </summary>
        public PWTrInternalPerson CreateRemoved( Guid savedProjectId, string accountUri, string email )
        {
            UserPermissionsWithMembership originalState = FindOriginalSyncState( accountUri, ref email );
            return new PWTrInternalPerson
            {
                IsAdmin = false,
                IsRightPublishTransmittal = false,
                IsRightReceiveSubmittal = false,
                IsRightViewPackage = false,
                IsProjectManager = false,
                IsRightReviewAnswer = false,
                Email = email,
                LastSnapshot = originalState,
                ExplicitlyAdded = false,
                ExternalID = originalState == null ? null : originalState.GetExternalId( savedProjectId ),
                AccountUri = accountUri
            };
        }

        /// <summary>
        /// Not written to JSON, so a deserialized snapshot has this set to false.
        /// </summary>
        [JsonIgnore]
        public bool IsMissing;
    }
}
