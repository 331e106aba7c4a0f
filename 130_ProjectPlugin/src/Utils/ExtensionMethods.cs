namespace ProjectPlugin.Utils
{
    public static class ExtensionMethods
    {
        public static int LOWORD( this int number )
        {
            return number & ushort.MaxValue;
        }
    }
}
