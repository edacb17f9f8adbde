using Newtonsoft.Json;

namespace Mimelia.Motion.Runtime.Serialization
{
    /// <summary>
    /// Reads and writes messages through one shared Newtonsoft serializer; each field is named by
    /// its JsonProperty attribute.
    /// </summary>
    public static class Serializer
    {
        private static readonly JsonSerializer Json = JsonSerializer.CreateDefault();

        public static void Serialize(JsonWriter writer, object instance)
        {
            Json.Serialize(writer, instance);
        }

        public static T Deserialize<T>(JsonReader reader)
        {
            return Json.Deserialize<T>(reader);
        }
    }
}
