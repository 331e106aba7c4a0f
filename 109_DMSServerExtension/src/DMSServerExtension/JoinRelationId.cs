/*
 * Pairs a relationship class name with a traversal direction and gives the pair value equality, so
 * it can serve as a dictionary or set key.
 */
using System;
using System.Runtime.InteropServices;
using Bentley.ECObjects.Instance;

namespace DMSServerExtension
    {
    public partial class JoinRelationId
        {
        private string relClass;
        private RelatedInstanceDirection direction;

        public JoinRelationId (string relClass, RelatedInstanceDirection direction)
            {
            this.relClass = relClass;
            this.direction = direction;
            }

        [return: MarshalAs (UnmanagedType.U1)]
        public override bool Equals (object obj)
            {
            JoinRelationId second = obj as JoinRelationId;
            if (null == second)
                return false;

            if (direction != second.direction)
                return false;

            // Names are compared with String.Equals, which is ordinal. A null name matches only
            // another null name.
            if ((null != relClass) && (null != second.relClass))
                return relClass.Equals (second.relClass);
            else
                return (relClass == second.relClass);
            }

        public override int GetHashCode ()
            {
            // Equal ids always hash alike. A null name contributes 0, so its hash is just the
            // direction's integer value; otherwise the direction is XORed with the name's hash.
            int classHash = (null == relClass) ? 0 : relClass.GetHashCode ();

            return (int)direction ^ classHash;
            }
        }
    }
