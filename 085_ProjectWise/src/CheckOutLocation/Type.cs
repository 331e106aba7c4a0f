/*
 * Flag values for a checked-out copy: the low four bits hold the out type, and the higher bits are
 * separate markers.
 */
using System;
using System.Runtime;

namespace ProjectWise.CheckOutLocation
{
	[Flags]
	public enum Type
	{
		AccessRightIssueOnly = 1073741824,
		NotAllOut = 536870912,
		MasterDoc = 268435456,
		Satellite = 524288,
		Workfile = 262144,
		Shareable = 131072,
		UserMime = 65536,
		LeaveCopy = 16384,
		AlreadyOut = 8192,
		UpToDate = 4096,
		/// <summary>
		/// Masking extracts the out type, so 8193 &amp; 15 = 1 gives CheckedOut; Copied is zero, so
		/// HasFlag cannot detect it.
		/// </summary>
		OutTypeMask = 15,
		GivenOut = 4,
		Exported = 2,
		CheckedOut = 1,
		Copied = 0,
		Shared = 8
	}
}
