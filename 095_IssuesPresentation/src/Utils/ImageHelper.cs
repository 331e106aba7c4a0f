using System;

namespace IssuesPresentation.Utils
{
    /// <summary>
    /// Images that the issue service takes as attachments
    /// </summary>
    public static class ImageHelper
    {
        public static readonly string[] SupportedImgExt = { "*.png", "*.jpg", "*.jpeg", "*.bmp", "*.gif" };

        /// <summary>
        /// An image as a data URL of its format (png, jpg, ...)
        /// </summary>
        public static string ToBase64(byte[] image, string format)
        {
            if (image == null) return null;
            string type = format == "jpg" ? "jpeg" : format;
            return "data:image/" + type + ";base64," + Convert.ToBase64String(image);
        }
    }
}
