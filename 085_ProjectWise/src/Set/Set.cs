/*
 * Options for sets: how members are versioned, how they relate and transfer, and the set kind.
 */
using System;
using System.Runtime;

namespace ProjectWise.Set
{
	public enum MemberVersioningRule
	{
		Current = 1,
		Latest = 0
	}

	/// <summary>
	/// Values start at 2, so zero, the default, is not a named relation.
	/// </summary>
	public enum RelationType
	{
		Satellite = 5,
		Redline = 3,
		Sibling = 2,
		Reference = 4
	}

	public enum TransferType
	{
		Unknown = 0,
		Copy = 1,
		Checkout = 2
	}

	public enum Type
	{
		Unknown = 0,
		Logical = 3,
		Flat = 2
	}
}
