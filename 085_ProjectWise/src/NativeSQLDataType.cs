/*
 * Native column type codes that use every integer from 0 to 23 plus 26; 24, 25 and 27 are unused
 * here, though SQLDataType uses them for big integers and time spans.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;

namespace ProjectWise
{
	public enum NativeSQLDataType
	{
		BigInt = 23,
		Binary = 18,
		Char = 9,
		Double = 7,
		Unknown = 0,
		TinyInt = 26,
		LongVarBinary = 20,
		VarBinary = 19,
		TimeStamp = 17,
		Time = 16,
		LongVarWChar = 14,
		VarWChar = 13,
		LongVarChar = 11,
		VarChar = 10,
		Real = 6,
		Float = 5,
		SmallInt = 4,
		Integer = 3,
		Numeric = 1,
		Guid = 21,
		WChar = 12,
		DateTime = 8,
		Decimal = 2,
		Bit = 22,
		Date = 15
	}
}
