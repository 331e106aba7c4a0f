/*
 * Holds the shapes that Yammer's JSON answers are read into, with property names written like the
 * JSON keys so that Json.NET can match them by name. Several collection properties start out as
 * empty instances, so reading them stays possible when the JSON leaves them out. SerializedJson<T>
 * is the one entry point shown for turning a JSON string into any of these types.
 */
namespace SharePointPlugin
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    // The parts of Yammer's REST answers (messages, users, references) that the plug-in reads.

    public class RootObject
    {
        /// <summary>
        /// Has no default, so it stays null when the answer has no messages key.
        /// </summary>
        public List<Message> messages { get; set; }
        public Meta meta { get; set; }
    }

    public class Meta
    {
        /// <summary>
        /// Read directly from the answer's meta object; a missing key leaves false.
        /// </summary>
        public bool older_available { get; set; }
    }

    public class Message
    {
        public string id { get; set; }
        public string sender_id { get; set; }
        public string replied_to_id { get; set; }
        public string thread_id { get; set; }
        public string group_id { get; set; }
        public string created_at { get; set; }
        public string web_url { get; set; }
        public MessageBody body { get; set; }
        /// <summary>
        /// Starts as an empty list, so a message without this key still gives an empty list rather
        /// than null.
        /// </summary>
        public List<string> notified_user_ids { get; set; } = new List<string>();
        /// <summary>
        /// Starts as an empty LikedBy, whose names list is itself empty, so reading liked_by.names
        /// needs no null check when the key is absent.
        /// </summary>
        public LikedBy liked_by { get; set; } = new LikedBy();
    }

    public class MessageBody
    {
        public string plain { get; set; }
    }

    public class LikedBy
    {
        /// <summary>
        /// Kept as a string, whatever numeric form the JSON uses; it is not converted here.
        /// </summary>
        public string count { get; set; }
        public List<LikedByName> names { get; set; } = new List<LikedByName>();
    }

    public class LikedByName
    {
        public string user_id { get; set; }
        public string full_name { get; set; }
    }

    public class References
    {
        /// <summary>
        /// Starts empty, so an answer without references gives an empty list.
        /// </summary>
        public List<Reference> references { get; set; } = new List<Reference>();
    }

    public class Reference
    {
        public string id { get; set; }
        public string type { get; set; }
        public string full_name { get; set; }
        public string mugshot_url { get; set; }
    }

    public class YammerUser
    {
        /// <summary>
        /// Attributes map Yammer's "id" and "full_name" keys onto names that differ from the JSON,
        /// unlike the other classes here.
        /// </summary>
        [JsonProperty("id")]
        public string userId { get; set; }

        [JsonProperty("full_name")]
        public string fullName { get; set; }
    }

    /// <summary>Reads an object of type T from JSON.</summary>
    public static class SerializedJson<T> where T : new()
    {
        /// <summary>
        /// The new() constraint lets the method build an empty T when the JSON yields nothing;
        /// malformed JSON still throws from JsonConvert, since nothing is caught here.
        /// </summary>
        public static T GetInstanceFromJson(string json)
        {
            // Input such as the JSON text null deserializes to null, and the ?? then returns a
            // freshly constructed T instead.
            return JsonConvert.DeserializeObject<T>(json) ?? new T();
        }
    }
}
