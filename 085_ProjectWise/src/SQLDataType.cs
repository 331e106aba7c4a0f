/*
 * Column type codes; Float is 6 here, while NativeSQLDataType uses 6 for Real and 5 for Float.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;

namespace ProjectWise
{
	public enum SQLDataType
	{
		Binary = 18,
		Double = 7,
		Char = 9,
		Unknown = 0,
		/// <summary>
		/// Big integers are split by sign into 24 and 25.
		/// </summary>
		UnsignedBigInt = 25,
		SignedBigInt = 24,
		TimeStamp = 17,
		Time = 16,
		Float = 6,
		TimeSpan = 27,
		Guid = 21,
		WChar = 12,
		Bit = 22,
		Date = 15,
		Short = 4,
		Long = 3
	}
}
