/*
 * Carries a label string for one trigger on a device, addressed by interface, device and trigger
 * number, and converts it to and from BSON. The explicit IMessage.ToByteArray forwards to the
 * static ToByteArray. FromByteArray reads the same layout back through Serializer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class TriggerSetLabelRequest : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("triggerNumber")]
        public int TriggerNumber { get; set; }

        /// <summary>
        /// Label is stored exactly as set, including null or empty text. This class imposes no
        /// length or character rules.
        /// </summary>
        [JsonProperty("label")]
        public string Label { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static TriggerSetLabelRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<TriggerSetLabelRequest>(reader);
                return deserialized;
            }
        }

        /// <summary>
        /// Each call creates its own MemoryStream and BsonDataWriter, so no stream or writer is
        /// reused between calls.
        /// </summary>
        internal static byte[] ToByteArray(TriggerSetLabelRequest instance) {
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
