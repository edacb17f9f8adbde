namespace Mimelia.Motion.Ascii
{
    /// <summary>
    /// Which of a trigger's action slots a request sets.
    /// </summary>
    public enum TriggerAction
    {
        All = 0,
        A = 1,
        B = 2,
    }

    /// <summary>
    /// How a trigger compares a watched value against its threshold.
    /// </summary>
    public enum TriggerCondition
    {
        EQ = 0,
        NE = 1,
        GT = 2,
        GE = 3,
        LT = 4,
        LE = 5,
    }

    /// <summary>
    /// How a fired trigger combines its value with a setting's current value.
    /// </summary>
    public enum TriggerOperation
    {
        SetTo = 0,
        IncrementBy = 1,
        DecrementBy = 2,
    }

    /// <summary>
    /// The kind of I/O port a trigger watches; channels are numbered within each kind.
    /// </summary>
    public enum IoPortType
    {
        None = 0,
        AnalogInput = 1,
        AnalogOutput = 2,
        DigitalInput = 3,
        DigitalOutput = 4,
    }

    /// <summary>
    /// The state of one trigger: its condition text, the commands it sends when it fires, and
    /// whether it is armed.
    /// </summary>
    public class TriggerState
    {
        [Newtonsoft.Json.JsonProperty("condition")]
        public string Condition { get; set; }

        [Newtonsoft.Json.JsonProperty("actions")]
        public string[] Actions { get; set; }

        [Newtonsoft.Json.JsonProperty("enabled")]
        public bool Enabled { get; set; }
    }

    /// <summary>
    /// An ASCII-protocol reply that matched no request.
    /// </summary>
    public class UnknownResponseEvent
    {
        [Newtonsoft.Json.JsonProperty("deviceAddress")]
        public int DeviceAddress { get; set; }

        [Newtonsoft.Json.JsonProperty("axisNumber")]
        public int AxisNumber { get; set; }

        [Newtonsoft.Json.JsonProperty("data")]
        public string Data { get; set; }
    }
}
