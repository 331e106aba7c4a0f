/*
 * Column data types 1 to 6, then IdArray at 14; 0 and 7 to 13 are unnamed.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWViewColumnDataType
    {
        Boolean = 1,
        DateTime = 2,
        Decimal = 3,
        Integer = 4,
        IntegerSizeInBytes = 5,
        String = 6,
        IdArray = 14
    }
}
