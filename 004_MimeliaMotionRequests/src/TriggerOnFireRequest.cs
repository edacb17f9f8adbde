/*
 * Holds what a trigger does when it fires, given as an action, an axis and a command string, and
 * converts it to and from BSON bytes. The explicit IMessage.ToByteArray forwards to the static
 * ToByteArray. FromByteArray rebuilds an instance from bytes in the same layout, and both
 * directions use Serializer.
 */
using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Ascii;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerOnFireRequest : IMessage {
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

        /// <summary>
        /// This class does no validation of Command or of its combination with Action. Both are
        /// written as independent fields.
        /// </summary>
        [JsonProperty("command")]
        public string Command { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        /// <summary>
        /// Returns whatever Serializer produces from the reader. The reader and the stream are both
        /// disposed when the using blocks end, after that value has been obtained.
        /// </summary>
        internal static TriggerOnFireRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerOnFireRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(TriggerOnFireRequest instance) {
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
