/*
 * Carries one Units value as a message and converts it to and from BSON. The static ToByteArray
 * and FromByteArray use Serializer, and the explicit IMessage.ToByteArray forwards to the static
 * writer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class UnitGetSymbolRequest : IMessage {
        /// <summary>
        /// The form the enum takes in BSON is decided by Serializer, not by this class.
        /// </summary>
        [JsonProperty("unit")]
        public Units Unit { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static UnitGetSymbolRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<UnitGetSymbolRequest>(reader);
                return deserialized;
            }
        }

        /// <summary>
        /// The writer's using block closes before ToArray, so its pending BSON output is flushed
        /// into the stream first.
        /// </summary>
        internal static byte[] ToByteArray(UnitGetSymbolRequest instance) {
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
