/*
 * Carries a timeout and a list of warning flag names for an axis on a device, and converts them to
 * and from BSON bytes. The static ToByteArray writes the instance through Serializer into a
 * MemoryStream, and FromByteArray reads such bytes back. The explicit IMessage.ToByteArray
 * forwards to the static writer.
 */
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;
using Mimelia.Motion.Runtime;
using Mimelia.Motion.Runtime.Serialization;


namespace Mimelia.Motion.Requests {
    internal class WaitToClearWarningsRequest : IMessage {
        [JsonProperty("interfaceId")]
        public int InterfaceId { get; set; }

        [JsonProperty("device")]
        public int Device { get; set; }

        [JsonProperty("axis")]
        public int Axis { get; set; }

        /// <summary>
        /// Timeout is a plain double. No unit or range is attached to it or checked here.
        /// </summary>
        [JsonProperty("timeout")]
        public double Timeout { get; set; }

        /// <summary>
        /// A null or empty array is serialized as it is, and the flag strings are not checked
        /// against any list.
        /// </summary>
        [JsonProperty("warningFlags")]
        public string[] WarningFlags { get; set; }


        public override string ToString() {
            return ObjectDumper.Dump(this);
        }


        byte[] IMessage.ToByteArray() {
            return ToByteArray(this);
        }

        internal static WaitToClearWarningsRequest FromByteArray(byte[] buffer) {
            using (var memoryStream = new MemoryStream(buffer))
            using (var reader = new BsonDataReader(memoryStream))
            {
                var deserialized = Serializer.Deserialize<WaitToClearWarningsRequest>(reader);
                return deserialized;
            }
        }

        internal static byte[] ToByteArray(WaitToClearWarningsRequest instance) {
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
