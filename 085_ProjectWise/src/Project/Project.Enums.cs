/*
 * Manager kinds start at one, so a default ManagerType names none.
 */
using System;
using System.Runtime;

namespace ProjectWise.Project
{
	public enum ManagerType
	{
		AllUsers = 4,
		UserList = 3,
		Group = 2,
		User = 1
	}

	public enum Type
	{
		Rich = 2,
		Normal = 0
	}
}
