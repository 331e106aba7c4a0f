/*
 * Holds the string constants used as property names, one of which contains a space.
 */
namespace ODMAManagedArx
{
    class PropNames
    {
        public const string ODMAID = "ODMAID";
        public const string LastSheetID = "LastSheetID";
        public const string SheetID = "SheetID";
        public const string TemplateODMAID = "TemplateODMAID";
        public const string DMSLocation = "Dms Location";
    }
}
