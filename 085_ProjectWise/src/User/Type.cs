/*
 * User kinds; Logical is zero, so it is the default value.
 */
using System;
using System.Runtime;

namespace ProjectWise.User
{
	public enum Type
	{
		Windows = 1,
		Enabled = 2,
		Disabled = 3,
		Logical = 0
	}
}
