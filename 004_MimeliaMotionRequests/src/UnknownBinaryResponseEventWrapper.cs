/*
 * Pairs an interface id with an unknown-response event from the Binary namespace, so both travel
 * as one BSON message. Conversion in either direction goes through Serializer, via the static
 * ToByteArray and FromByteArray. The explicit IMessage.ToByteArray forwards to the static writer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class UnknownBinaryResponseEventWrapper : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        /// <summary>
        /// Typed with the Binary namespace's UnknownResponseEvent, while
        /// UnknownResponseEventWrapper uses the Ascii type of the same name under the same key. The
        /// two wrappers are therefore not interchangeable.
        /// </summary>
        [JsonProperty("unknownResponse")]
        public Mimelia.Motion.Binary.UnknownResponseEvent UnknownResponse { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static UnknownBinaryResponseEventWrapper FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<UnknownBinaryResponseEventWrapper>(reader);
                return deserialized;
            }
        }

        /// <summary>
        /// The writer is disposed before ToArray so that all of its bytes are in the stream when
        /// they are copied out.
        /// </summary>
        internal static byte[] ToByteArray(UnknownBinaryResponseEventWrapper instance) {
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
