/*
 * Eight colors numbered 0 to 7, with Undefined as the zero default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum Color
    {
        Undefined,

        Black,

        Red,

        Blue,

        Green,

        Grey,

        Orange,

        White
    }
}
