/*
 * Holds the settings of a trigger that fires on an I/O port condition, and converts them to and
 * from BSON bytes. The explicit IMessage.ToByteArray forwards to the static ToByteArray, and
 * FromByteArray builds a new instance from bytes written that way, so both directions go through
 * Serializer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Ascii;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerFireWhenIoRequest : IMessage {
        /// <summary>
        /// Each JsonProperty string is the key written to BSON. Renaming a C# property leaves the
        /// bytes unchanged, but editing a key string stops existing bytes from mapping back onto
        /// that property.
        /// </summary>
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("triggerNumber")]
        public int TriggerNumber { get; set; }

        [JsonProperty("portType")]
        public IoPortType PortType { get; set; }

        [JsonProperty("channel")]
        public int Channel { get; set; }

        [JsonProperty("triggerCondition")]
        public TriggerCondition TriggerCondition { get; set; }

        [JsonProperty("value")]
        public double Value { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerFireWhenIoRequest FromByteArray(byte[] buffer) {
            // A null buffer makes the MemoryStream constructor throw ArgumentNullException before
            // any reading happens.
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerFireWhenIoRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerFireWhenIoRequest instance) {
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
