/*
 * Holds one identifier value, either a Guid, a DateTime or a ulong depending on the constructor
 * used, and compares instances by all three fields.
 */
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class ObjectIdVal
    {
        private readonly DateTime? m_dateTime;
        private readonly Guid? m_guid;
        private readonly ulong? m_id;

        public ObjectIdVal( Guid? guid )
        {
            m_guid = guid;
        }

        public ObjectIdVal( DateTime? dateTime )
        {
            m_dateTime = dateTime;
        }

        public ObjectIdVal( ulong? id )
        {
            m_id = id;
        }

        /// <summary>
        /// Leaves all three fields null, so IsNull is true; passing null to any other constructor
        /// gives the same result.
        /// </summary>
        public ObjectIdVal()
        {
        }

        public Guid? Guid
        {
            get { return m_guid; }
        }

        public DateTime? DateTime
        {
            get { return m_dateTime; }
        }

        public ulong? Id
        {
            get { return m_id; }
        }

        public bool IsNull { get { return m_guid == null && m_id == null && m_dateTime == null; } }

        protected bool Equals( ObjectIdVal other )
        {
            return m_dateTime.Equals( other.m_dateTime ) && m_guid.Equals( other.m_guid ) && m_id == other.m_id;
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A nullable with no value hashes to 0, so an id of 7 alone gives (0 * 397) ^ 7 ^
                // 0 = 7; unchecked keeps the multiplication wrapping even in a checked build.
                int hashCode = m_guid.GetHashCode();
                hashCode = ( hashCode * 397 ) ^ m_id.GetHashCode();
                hashCode = hashCode ^ m_dateTime.GetHashCode();
                return hashCode;
            }
        }

        public override bool Equals( object obj )
        {
            if (ReferenceEquals(null, obj))
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            // Requires the exact same runtime type, so a derived instance never equals a base
            // instance even when the fields match.
            return obj.GetType() == GetType() && Equals( (ObjectIdVal) obj );
        }
    }
}
