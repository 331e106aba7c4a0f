using System.Collections.Generic;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	/// <summary>
	/// Comparer to return true if two IGuidObject classes have the same id.  For use with LINQ distinct.
	/// </summary>
	public class ObjectGuidComparer : IEqualityComparer<IGuidObject>
	{
		public bool Equals(IGuidObject x, IGuidObject y)
		{
			if (x == null || y == null)
			{
				return x == null && null == y;
			}
			return x.Id == y.Id;
		}

		public int GetHashCode(IGuidObject obj)
		{
			return obj.Id.GetHashCode();
		}
	}
}
