/*
 * Holds the settings of a trigger that fires when an axis setting meets a condition against a
 * value in a unit, and round-trips them through BSON. The explicit IMessage.ToByteArray delegates
 * to the static ToByteArray, which writes the instance through Serializer into a MemoryStream.
 * FromByteArray reverses that from a byte buffer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Ascii;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerFireWhenSettingRequest : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("triggerNumber")]
        public int TriggerNumber { get; set; }

        [JsonProperty("axis")]
        public int Axis { get; set; }

        /// <summary>
        /// Setting is kept as an unchecked string, so a misspelled name passes through
        /// serialization unchanged.
        /// </summary>
        [JsonProperty("setting")]
        public string Setting { get; set; }

        [JsonProperty("triggerCondition")]
        public TriggerCondition TriggerCondition { get; set; }

        [JsonProperty("value")]
        public double Value { get; set; }

        [JsonProperty("unit")]
        public Units Unit { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerFireWhenSettingRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerFireWhenSettingRequest>(reader);
                return deserialized;
            }
        }

        /// <summary>
        /// ToArray copies the stream's contents into a new array, so the caller can keep or modify
        /// the result without affecting the stream.
        /// </summary>
        internal static byte[] ToByteArray(TriggerFireWhenSettingRequest instance) {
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
