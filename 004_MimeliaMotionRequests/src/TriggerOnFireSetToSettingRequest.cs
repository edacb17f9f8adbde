/*
 * Holds a fire action that applies an operation to a setting on one axis using a second setting
 * named on FromAxis, and converts it to and from BSON bytes. The static ToByteArray and
 * FromByteArray go through Serializer, and the explicit IMessage.ToByteArray forwards to the
 * static writer.
 */
using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Ascii;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerOnFireSetToSettingRequest : IMessage {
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

        [JsonProperty("operation")]
        public TriggerOperation Operation { get; set; }

        /// <summary>
        /// FromAxis and FromSetting form a second axis-and-setting pair beside Axis and Setting.
        /// Both pairs are serialized as independent fields, with no check that they differ.
        /// </summary>
        [JsonProperty("fromAxis")]
        public int FromAxis { get; set; }

        [JsonProperty("fromSetting")]
        public string FromSetting { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerOnFireSetToSettingRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerOnFireSetToSettingRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerOnFireSetToSettingRequest instance) {
            using (var memoryStream = new MemoryStream())
            {
                // The BSON bytes are only guaranteed to be in the stream once the writer is
                // disposed. For that reason ToArray comes after this block, not inside it.
                using (var writer = new BsonDataWriter(memoryStream))
                {
                    Serializer.Serialize(writer, instance);
                }

                return memoryStream.ToArray();
            }
        }
    }
}
