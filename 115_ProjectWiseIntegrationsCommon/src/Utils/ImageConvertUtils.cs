using System;

namespace ProjectWise.Integrations.Common.Utils
{
    /// <summary>
    /// Images to the text forms that the web services take
    /// </summary>
    public static class ImageConvertUtils
    {
        public static string ToBase64(byte[] image, bool insertLineBreaks)
        {
            if (image == null) return null;
            return Convert.ToBase64String(image, insertLineBreaks ? Base64FormattingOptions.InsertLineBreaks : Base64FormattingOptions.None);
        }
    }
}
