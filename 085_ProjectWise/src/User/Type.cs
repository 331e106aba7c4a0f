using System;
using System.Runtime;

namespace ProjectWise.User
{
	public enum Type
	{
		Windows = 1,
		Logical = 0
	}
}
