/*
 * Wraps an array of trigger states so the whole set travels as one BSON message. ToByteArray and
 * FromByteArray convert it with Serializer, and the explicit IMessage.ToByteArray forwards to the
 * static version.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerStates : IMessage {
        [JsonProperty("states")]
        public Mimelia.Motion.Ascii.TriggerState[] States { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerStates FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerStates>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerStates instance) {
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
