/*
 * Holds a fixed prefix and width and gives the pair value equality, so instances with equal fields
 * compare and hash alike.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	/// <summary>
	/// Represents parsed numbering rules for use in generating sequential document codes
	/// </summary>
	public class NumberingRules : IEquatable<NumberingRules>
	{
		public readonly string Prefix;
		public readonly uint Width;

		public NumberingRules(string prefix, uint width)
		{
			Prefix = prefix;
			Width = width;
		}

		public override bool Equals(object obj)
		{
			if (ReferenceEquals(null, obj)) return false;
			if (ReferenceEquals(this, obj)) return true;
			// Requiring the exact runtime type keeps a subclass instance from equalling a base
			// instance.
			if (obj.GetType() != GetType()) return false;
			return Equals((NumberingRules)obj);
		}

		public bool Equals(NumberingRules other)
		{
			if (ReferenceEquals(null, other)) return false;
			if (ReferenceEquals(this, other)) return true;
			return string.Equals(Prefix, other.Prefix) && Width == other.Width;
		}

		public override int GetHashCode()
		{
			// A null prefix counts as 0, so prefix null with width 4 hashes to (0 * 397) ^ 4 = 4.
			return ((Prefix != null ? Prefix.GetHashCode() : 0) * 397) ^ (int)Width;
		}

		public static bool operator ==(NumberingRules left, NumberingRules right)
		{
			// The static object.Equals returns true for two nulls and false for one before calling
			// the override.
			return Equals(left, right);
		}

		public static bool operator !=(NumberingRules left, NumberingRules right)
		{
			return !Equals(left, right);
		}
	}
}
