using System.Collections.Generic;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    /// <summary>
    /// Comparator for IGUidObject.
    /// Desired to be used with the ObjectContainer&lt;T&gt; framework.
    /// </summary>
    public class ObjectGuidComparer : IEqualityComparer<IGuidObject>
    {
        public bool Equals(IGuidObject x, IGuidObject y)
        {
            if (x == null || y == null)
            {
                return (((x == null) && (y == null)));
            }

            return x.Id == y.Id;
        }

        public int GetHashCode(IGuidObject obj)
        {
            return obj.Id.GetHashCode();
        }
    }
}
