/*
 * Lists the value types a COM client can give an attribute. The numbers must match the COM type
 * library, and AddAttribute maps them onto Word property kinds.
 */
using System.Runtime.InteropServices;

namespace Interop.AttributeExchangeOffice
{
    [Guid("D4EFD93E-4191-4E07-A7EB-A7443EA961CC")]
    [TypeIdentifier("4810E3EB-93CB-408D-8E95-1D9C95FDA4E7", "Interop.AttributeExchangeOffice.AttributeType")]
    public enum AttributeType
    {
        AttributeTypeBoolean = 0,
        AttributeTypeDate = 1,
        AttributeTypeString = 2,
        AttributeTypeFloat = 3,
        AttributeTypeDouble = 4,
        AttributeTypeInt = 5,
        AttributeTypeLong = 6
    }
}
