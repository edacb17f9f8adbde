/*
 * Holds the settings of a trigger that fires once a distance has been covered on an axis, and
 * converts them to and from BSON bytes. The explicit IMessage.ToByteArray passes the instance to
 * the static ToByteArray, which serializes it with Serializer into a MemoryStream. FromByteArray
 * reads bytes in that layout back into a new instance.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerFireWhenDistanceTravelledRequest : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("triggerNumber")]
        public int TriggerNumber { get; set; }

        [JsonProperty("axis")]
        public int Axis { get; set; }

        [JsonProperty("distance")]
        public double Distance { get; set; }

        /// <summary>
        /// Unit is serialized next to Distance. Neither value is converted or range-checked here,
        /// so the pair is stored exactly as set.
        /// </summary>
        [JsonProperty("unit")]
        public Units Unit { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerFireWhenDistanceTravelledRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerFireWhenDistanceTravelledRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerFireWhenDistanceTravelledRequest instance) {
            using (var memoryStream = new MemoryStream())
            {
                // Disposing the writer before ToArray flushes its buffered BSON into the stream.
                // MemoryStream.ToArray still returns the bytes after the writer has closed the
                // stream.
                using (var writer = new BsonDataWriter(memoryStream))
                {
                    Serializer.Serialize(writer, instance);
                }

                return memoryStream.ToArray();
            }
        }
    }
}
