/*
 * Shared settings for ServiceDistributedCache. MaxSize caps the JSON length in characters (16 ×
 * 1024 = 16384 by default), and SerializerSettings is used for both writing and reading.
 */
using Newtonsoft.Json;

namespace SupplyChain.Extensions.Caching
{
    public class ServiceDistributedCacheOptions
    {
        public int MaxSize { get; set; } = 1024 * 16;

        public JsonSerializerSettings SerializerSettings { get; set; } = new JsonSerializerSettings()
        {
            MaxDepth = null,
            ReferenceLoopHandling = ReferenceLoopHandling.Error
        };
    }
}
