using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    /// <summary>
    /// Reads numeric and string identifiers out of a WSG server error's additional data.
    /// </summary>
    public static class WsgErrorExtensions
    {
        public static int? GetErrorId( this Error _this)
        {
            int? errorId = null;
            JToken token = null;

            // Null-conditional access plus the == true test make a missing server error, missing
            // additional data or missing key all give null instead of throwing.
            if (_this.WSGServerError?.AdditionalData?.TryGetValue("pwdmError", out token) == true)
            {
                errorId = token.Value<int?>();
            }

            return errorId;
        }

        public static string GetLogId(this Error _this)
        {
            string logId = null;
            JToken token = null;

            if (_this.WSGServerError?.AdditionalData?.TryGetValue("logId", out token) == true)
            {
                logId = token.Value<string>();
            }

            return logId;
        }
    }
}
