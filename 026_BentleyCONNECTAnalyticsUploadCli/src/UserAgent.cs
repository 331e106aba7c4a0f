namespace Bentley.CONNECT.Analytics.UploadClient
{
    /// <summary>
    /// The User-Agent of the client's HTTP requests.
    /// </summary>
    public static class UserAgent
    {
        /// <summary>
        /// Name and version of the client.
        /// </summary>
        public static string String
        {
            get
            {
                var name = typeof(UserAgent).Assembly.GetName();
                return string.Format("{0}/{1}", name.Name, name.Version);
            }
        }
    }
}
