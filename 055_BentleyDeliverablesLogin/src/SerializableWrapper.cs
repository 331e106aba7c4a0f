using Newtonsoft.Json;

namespace Bentley.Deliverables.Login
{
    /// <summary>Writes the wrapped object into a log message as JSON, when the message is written.</summary>
    internal class SerializableWrapper
    {
        private readonly object m_value;

        public SerializableWrapper(object value)
        {
            m_value = value;
        }

        public override string ToString()
        {
            try
            {
                return JsonConvert.SerializeObject(m_value, new JsonSerializerSettings { ReferenceLoopHandling = ReferenceLoopHandling.Ignore });
            }
            catch (JsonException e)
            {
                return $"{m_value?.GetType().Name}: {e.Message}";
            }
        }
    }
}
