/*
 * Carries one Units value and round-trips it through BSON. The static ToByteArray writes it with
 * Serializer into a MemoryStream, and FromByteArray reads it back from a byte buffer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class UnitGetEnumResponse : IMessage {
        [JsonProperty("unit")]
        public Units Unit { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        /// <summary>
        /// A null buffer makes the MemoryStream constructor throw ArgumentNullException before
        /// anything is read.
        /// </summary>
        internal static UnitGetEnumResponse FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<UnitGetEnumResponse>(reader);
                return deserialized;
            }
        }

        /// <summary>
        /// The returned array is a copy of the stream's contents, so the caller owns it.
        /// </summary>
        internal static byte[] ToByteArray(UnitGetEnumResponse instance) {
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
