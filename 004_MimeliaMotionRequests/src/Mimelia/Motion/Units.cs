namespace Mimelia.Motion
{
    /// <summary>
    /// Units of measure that a request or a setting value is given in. Native is the device's own
    /// unit (steps, or the setting's raw value).
    /// </summary>
    public enum Units
    {
        Native = 0,
        Length_Metres,
        Length_Centimetres,
        Length_Millimetres,
        Length_Micrometres,
        Length_Nanometres,
        Length_Inches,
        Velocity_MetresPerSecond,
        Velocity_MillimetresPerSecond,
        Velocity_InchesPerSecond,
        Acceleration_MetresPerSecondSquared,
        Acceleration_MillimetresPerSecondSquared,
        Angle_Degrees,
        Angle_Radians,
        AngularVelocity_DegreesPerSecond,
        AngularAcceleration_DegreesPerSecondSquared,
        Time_Seconds,
        Time_Milliseconds,
        Percent,
    }
}
