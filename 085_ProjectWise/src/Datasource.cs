/*
 * Represents one datasource connection as a native handle, together with helper objects for
 * projects, documents, storages and other areas. Each helper is created once with a back-reference
 * to this instance. The public constructor creates an owning instance with no handle, while the
 * internal one wraps an existing handle without owning it. A non-null handle means logged in.
 * Dispose logs out only an owned, logged-in instance and reports failures through tracing instead
 * of throwing. Static members list the known datasources, wrap the active one and refresh the
 * list.
 */
using System;
using System.Diagnostics;
using System.Runtime.ExceptionServices;
using static ProjectWise.NativeMethods;

namespace ProjectWise
{
    public partial class Datasource : IDisposable
    {

        /// <summary>
        /// Null means not logged in; Logout resets it to null after a successful native logout.
        /// </summary>
        private unsafe void* _Handle;

        private Projects _Projects;
        private Documents _Documents;
        private Storages _Storages;

        public Projects Projects
        {
            get
            {
                return _Projects;
            }
            private set
            {
                _Projects = value;
            }
        }

        public Documents Documents
        {
            get
            {
                return _Documents;
            }
            private set
            {
                _Documents = value;
            }
        }

        public Storages Storages
        {
            get
            {
                return _Storages;
            }
            private set
            {
                _Storages = value;
            }
        }

        private Sets _Sets;

        public Sets Sets
        {
            get
            {
                return _Sets;
            }
            private set
            {
                _Sets = value;
            }
        }

        private Users _Users;

        public Users Users
        {
            get
            {
                return _Users;
            }
            private set
            {
                _Users = value;
            }
        }

        private Query _Query;

        public Query Query
        {
            get
            {
                return _Query;
            }

            private set
            {
                _Query = value;
            }
        }

        private AuditTrail _AuditTrail;

        public AuditTrail AuditTrail
        {
            get
            {
                return _AuditTrail;
            }

            private set
            {
                _AuditTrail = value;
            }
        }

        private Environments _Environments;
        public Environments Environments
        {
            get
            {
                return _Environments;
            }

            private set
            {
                _Environments = value;
            }
        }

        private LinkTables _LinkTables;

        public LinkTables LinkTables
        {
            get
            {
                return _LinkTables;
            }

            private set
            {
                _LinkTables = value;
            }
        }

        private SQL _SQL;

        public SQL SQL
        {
            get
            {
                return _SQL;
            }

            private set
            {
                _SQL = value;
            }
        }

        private FileExtension _FileExtension;

        public FileExtension FileExtension
        {
            get
            {
                return _FileExtension;
            }

            private set
            {
                _FileExtension = value;
            }
        }

        /// <summary>
        /// Only an owning instance logs out on Dispose; wrapped handles are left to whoever created
        /// them.
        /// </summary>
        private bool IsOwner;

        /// <summary>
        /// Starts with a null handle, so IsLoggedIn stays false until the internal Handle setter
        /// assigns one.
        /// </summary>
        public unsafe Datasource()
        {
            _Handle = null;
            IsOwner = true;
            InitFields();
        }

        /// <summary>
        /// The handle is borrowed, so disposing this instance never logs it out.
        /// </summary>
        internal unsafe Datasource(void* handle)
        {
            IsOwner = false;
            _Handle = handle;
            InitFields();
        }

        /// <summary>
        /// Both constructors call this, so every helper property is non-null from construction on
        /// and refers back to this instance.
        /// </summary>
        private void InitFields()
        {
            _Projects = new Projects(this);
            _Documents = new Documents(this);
            _Storages = new Storages(this);
            _Sets = new Sets(this);
            _Users = new Users(this);
            _Query = new Query(this);
            _AuditTrail = new AuditTrail(this);
            _Environments = new Environments(this);
            _LinkTables = new LinkTables(this);
            _SQL = new SQL(this);
            _FileExtension = new FileExtension(this);
        }

        public unsafe IntPtr Handle
        {
            get
            {
                return new IntPtr(_Handle);
            }

            // Stores the pointer as given; assigning IntPtr.Zero makes IsLoggedIn false.
            internal set
            {
                _Handle = value.ToPointer();
            }
        }

        public unsafe Boolean IsLoggedIn
        {
            get
            {
                return (null != _Handle);
            }
        }

        /// <summary>
        /// Selects the native list of datasources; each row exposes the Name property.
        /// </summary>
        internal class Buffer : ProjectWise.Buffer
        {
            internal unsafe Buffer() : base(Select(SelectType.Datasource))
            {
            }

            public string GetName(uint ulIdx)
            {
                return GetStringProperty((int)Property.Name, ulIdx);
            }

            public enum Property
            {
                Type = 1, NativeType = 2, Name = 3, InternalName = 4, SrvAddress = 5, IsPublishedByConnSrv = 6, FullName = 7
            }
        }

        public class Properties
        {

            private readonly Buffer Buff;
            private readonly uint Idx;

            internal Properties(Buffer buffer, uint idx)
            {
                Buff = buffer;
                Idx = idx;
            }

            public String Name
            {
                get
                {
                    return Buff.GetName(Idx);
                }
            }
        }

        /// <summary>
        /// Every element shares one buffer and holds its own row index, so names are read on
        /// access. An empty selection gives a zero-length array, because Length is 0 for a null
        /// handle. With three datasources the result is elements 0, 1 and 2.
        /// </summary>
        public static Properties[] Select()
        {
            Buffer buff = new Buffer();

            Properties[] props = new Properties[buff.Length];
            uint j = 0, end = buff.Length;
            while (j < end)
            {
                props[j] = new Properties(buff, j);
                ++j;
            }
            return props;
        }

        /// <summary>
        /// Returns null when no datasource is active; otherwise the instance it returns is
        /// non-owning, so disposing it leaves the session logged in.
        /// </summary>
        public static unsafe Datasource CreateFromActive()
        {
            void* pds = aaApi_GetActiveDatasource();
            if (null == pds)
            {
                return null;
            }
            return new Datasource(pds);
        }

        public static void RefreshList()
        {
            unsafe
            {
                if (0 == aaApi_RefreshDatasourceList())
                {
                    throw new PwException();
                }
            }
        }

        public unsafe void Logout()
        {
            if (!IsLoggedIn)
            {
                // Sets NO_ACTIVE_DATASOURCE so the thrown PwException carries that code instead of
                // a stale error.
                Error.SetLast(ErrorCode.NO_ACTIVE_DATASOURCE, null, null);
                throw new PwException();
            }
            
            // in an effort to be more robust, we'll log this guy out, and then de-reference the handle after
            if (0 == aaApi_LogoutByHandle(_Handle))
            {
                // On failure the handle is kept, so the instance still reports being logged in.
                throw new PwException();
            }

            _Handle = null;
        }

        /// <summary>
        /// Any exception from Logout is traced and asserted rather than rethrown, so Dispose does
        /// not throw because of it.
        /// </summary>
        private void releaseResources()
        {
            try
            {
                if (IsLoggedIn && IsOwner)
                {
                    Logout();
                }
            }
            catch (Exception e)
            {
                Trace.TraceError(e.ToString());
                Debug.Assert(false);
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose(bool fromUserCode)
        {
            if (fromUserCode)
            {
                releaseResources();
            }
            else
            {
                releaseResources();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

}
