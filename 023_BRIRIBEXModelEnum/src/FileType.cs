/*
 * File kinds run from Html at 1 through Pdf at 26 in declaration order, so inserting a member
 * mid-list renumbers every later one.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum FileType
    {
        Html = 1,

        Mdb,

        Dwg,

        Dxf,

        Dgn,

        Hmr,

        Xls,

        Doc,

        Ppt,

        Ref,

        Txt,

        Ini,

        Gif,

        Bmp,

        Tif,

        Cit,

        Cal,

        Jpg,

        Png,

        Zip,

        Rdl,

        Red,

        Xcm,

        Jsm,

        Dpr,

        Pdf
    }
}
