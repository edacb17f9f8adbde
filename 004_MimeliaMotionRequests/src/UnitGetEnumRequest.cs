/*
 * Carries one unit symbol string and converts it to and from BSON with Serializer. The explicit
 * IMessage.ToByteArray forwards to the static ToByteArray, and FromByteArray reads the same layout
 * back.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class UnitGetEnumRequest : IMessage {
        /// <summary>
        /// Symbol is sent as given, with no trimming, case folding or null check here.
        /// </summary>
        [JsonProperty("symbol")]
        public string Symbol { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        /// <summary>
        /// Reachable only through an IMessage reference. Code that holds this type directly calls
        /// the static overload instead.
        /// </summary>
        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static UnitGetEnumRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<UnitGetEnumRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(UnitGetEnumRequest instance) {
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
