/*
 * Two enums: three size choices numbered from 0, and three type choices numbered 0 to 2.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum FontSize
    {
        Normal,

        Small,

        Big
    }

    public enum FontType
    {
        Normal = 0,

        Bold = 1,

        Italic = 2
    }
}
