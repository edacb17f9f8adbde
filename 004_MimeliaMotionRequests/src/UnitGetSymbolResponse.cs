/*
 * Carries one unit symbol string and converts it to and from BSON. The static ToByteArray and
 * FromByteArray use Serializer, and the explicit IMessage.ToByteArray forwards to the static
 * writer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class UnitGetSymbolResponse : IMessage {
        /// <summary>
        /// Holds whatever text Serializer reads back. A null or empty value is not rejected here.
        /// </summary>
        [JsonProperty("symbol")]
        public string Symbol { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        /// <summary>
        /// The reader and the stream are both disposed once the deserialized object has been
        /// obtained, before it is returned.
        /// </summary>
        internal static UnitGetSymbolResponse FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<UnitGetSymbolResponse>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(UnitGetSymbolResponse instance) {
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
