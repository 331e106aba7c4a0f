/*
 * Splits a 32-bit int into its low and high 16-bit words.
 */
namespace ProjectPlugin.Utils
{
    public static class ExtensionMethods
    {
        public static int LOWORD( this int number )
        {
            return number & ushort.MaxValue;
        }

        public static int HIWORD( this int number )
        {
            // Masking after the shift clears sign-extended bits: 0x12345678 gives 0x1234, and -1
            // gives 0xFFFF.
            return ( number >> 16 ) & ushort.MaxValue;
        }
    }
}
