namespace Mimelia.Motion.Binary
{
    /// <summary>
    /// A binary-protocol reply that matched no request: the device that sent it, its command
    /// byte and its data word.
    /// </summary>
    public class UnknownResponseEvent
    {
        [Newtonsoft.Json.JsonProperty("deviceAddress")]
        public int DeviceAddress { get; set; }

        [Newtonsoft.Json.JsonProperty("command")]
        public int Command { get; set; }

        [Newtonsoft.Json.JsonProperty("data")]
        public int Data { get; set; }
    }
}
