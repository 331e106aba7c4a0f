/*
 * Column type codes whose numbers match SQLDataType members, with Bool sharing 22 with Bit.
 */
using System;
using System.Runtime;

namespace ProjectWise.LinkTableCol
{
	public enum Type
	{
		Binary = 18,
		Double = 7,
		Char = 9,
		Unknown = 0,
		Bool = 22,
		Timestamp = 17,
		Float = 6,
		Wchar = 12,
		Short = 4,
		Long = 3
	}
}
