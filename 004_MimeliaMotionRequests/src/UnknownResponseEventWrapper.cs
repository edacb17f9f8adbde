/*
 * Pairs an interface id with an unknown-response event from the Ascii namespace, so both travel as
 * one BSON message. The static ToByteArray and FromByteArray convert it through Serializer, and
 * the explicit IMessage.ToByteArray forwards to the static writer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class UnknownResponseEventWrapper : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        /// <summary>
        /// Uses the Ascii namespace's UnknownResponseEvent. Bytes from
        /// UnknownBinaryResponseEventWrapper hold the Binary type under this same key.
        /// </summary>
        [JsonProperty("unknownResponse")]
        public Mimelia.Motion.Ascii.UnknownResponseEvent UnknownResponse { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        /// <summary>
        /// As an explicit IMessage member, this is callable only through that interface, and it
        /// forwards to the static method.
        /// </summary>
        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static UnknownResponseEventWrapper FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<UnknownResponseEventWrapper>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(UnknownResponseEventWrapper instance) {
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
