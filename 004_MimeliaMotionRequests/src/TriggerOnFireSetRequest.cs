/*
 * Holds a fire action that applies an operation with a value and unit to a setting on an axis, and
 * converts it to and from BSON bytes. The explicit IMessage.ToByteArray forwards to the static
 * ToByteArray, and FromByteArray reads the same layout back, with Serializer doing the work in
 * both directions.
 */
using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Ascii;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerOnFireSetRequest : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("triggerNumber")]
        public int TriggerNumber { get; set; }

        [JsonProperty("action")]
        public TriggerAction Action { get; set; }

        [JsonProperty("axis")]
        public int Axis { get; set; }

        [JsonProperty("setting")]
        public string Setting { get; set; }

        /// <summary>
        /// Operation, Value and Unit are written as independent fields. No arithmetic or unit
        /// conversion happens in this class.
        /// </summary>
        [JsonProperty("operation")]
        public TriggerOperation Operation { get; set; }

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

        /// <summary>
        /// The buffer must hold a BSON document in the layout ToByteArray writes, because the same
        /// Serializer and property keys are used to read it back.
        /// </summary>
        internal static TriggerOnFireSetRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerOnFireSetRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerOnFireSetRequest instance) {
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
