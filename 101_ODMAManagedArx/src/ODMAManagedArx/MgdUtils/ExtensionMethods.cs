/*
 * Keeps the low 16 bits of an int, e.g. 0x12345678 gives 0x5678.
 */
namespace ODMAManagedArx.MgdUtils
{
    public static class ExtensionMethods
    {
        public static int LOWORD(this int number)
        { 
            return number & 0xffff; 
        }
    }
}
