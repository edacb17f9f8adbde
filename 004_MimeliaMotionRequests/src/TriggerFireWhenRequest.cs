/*
 * Carries a trigger's firing condition as free-form text, together with interface, device and
 * trigger number, and serializes it to and from BSON through Serializer. The static ToByteArray
 * and FromByteArray handle the two directions. The explicit IMessage.ToByteArray is the entry
 * point when the object is held as an IMessage.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerFireWhenRequest : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("triggerNumber")]
        public int TriggerNumber { get; set; }

        /// <summary>
        /// Condition is stored as given. Nothing here checks its content or rejects null or empty
        /// text.
        /// </summary>
        [JsonProperty("condition")]
        public string Condition { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerFireWhenRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerFireWhenRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerFireWhenRequest instance) {
            using (var memoryStream = new MemoryStream())
            {
                using (var writer = new BsonDataWriter(memoryStream))
                {
                    Serializer.Serialize(writer, instance);
                }

                return memoryStream.ToArray();
            }
        }
    }
}
