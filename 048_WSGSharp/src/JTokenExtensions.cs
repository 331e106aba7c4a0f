/*
 * Treats a missing token, a JSON null and an empty object alike, so {} counts as null.
 */
using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    public static class JTokenExtensions
    {
        public static bool IsNull(this JToken token)
        {
            return token == null
                || token.Type == JTokenType.Null
                || (token.Type == JTokenType.Object && !token.HasValues);
        }
    }
}
