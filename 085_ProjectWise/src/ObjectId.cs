/*
 * Serves as the base identity for objects keyed by a non-empty GUID. Two ids are equal only when
 * their runtime types match and their GUIDs are equal, and the hash code comes from the same GUID,
 * which keeps it consistent with Equals.
 */
using System;
using System.Runtime.InteropServices;

namespace ProjectWise
{   
    public abstract class ObjectId
    {
        private Guid _PersistentId;

        protected ObjectId(Guid globalId)
        {
            // Guid.Empty is rejected, so every instance carries a real identifier.
            if (globalId == Guid.Empty)
            {
                throw new ArgumentException();
            }
            Guid guid = globalId;
            _PersistentId = guid;
        }
        
        public override bool Equals(Object obj)
        {
            if (Object.ReferenceEquals(null, obj))
            {
                return false;
            }
            if (Object.ReferenceEquals(this, obj))
            {
                return true;
            }
            // Ids of different subclasses are unequal even when they share a GUID.
            if (obj.GetType() != this.GetType())
            {
                return false;
            }
            return Equals((ObjectId)obj);
        }

        protected bool Equals(ObjectId other)
        {
            Guid eqOther = other.PersistentId;
            return PersistentId == eqOther;
        }

        public Guid PersistentId
        {
            get
            {
                return _PersistentId;
                
            }
            
            private set
            {
                _PersistentId = value;
            }
        }

        public override int GetHashCode()
        {
            Guid guid = this.PersistentId;
            return guid.GetHashCode();
        }
    }
}
