// Stand-in for the Mimelia.Motion device library (not served by any registry): the firmware version,
// the library's exceptions and the product data it converts units with.
using System;
using System.Collections.Generic;

namespace Mimelia.Motion
{
    /// <summary>A device's firmware version, e.g. 7.39 build 16071.</summary>
    public struct FirmwareVersion
    {
        public FirmwareVersion(int major, int minor, int build)
        {
            Major = major;
            Minor = minor;
            Build = build;
        }

        public int Major { get; }
        public int Minor { get; }
        public int Build { get; }

        /// <summary>Reads "7.39.16071".</summary>
        public static FirmwareVersion Parse(string text)
        {
            var parts = text.Split('.');
            return new FirmwareVersion(int.Parse(parts[0]), int.Parse(parts[1]), int.Parse(parts[2]));
        }

        public override string ToString() => Major + "." + Minor + "." + Build;
    }

    /// <summary>The port could not be opened.</summary>
    public class ConnectionFailedException : MotionLibException
    {
        public ConnectionFailedException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>The device rejected a command; Reason is its rejection reason (BADDATA, BADCOMMAND ...).</summary>
    public class CommandFailedException : MotionLibException
    {
        public CommandFailedException(string command, string reason)
            : base("Command \"" + command + "\" rejected: " + reason) { Reason = reason; }

        public string Reason { get; }
    }

    /// <summary>No reply came to a request.</summary>
    public class RequestTimeoutException : MotionLibException
    {
        public RequestTimeoutException(string message) : base(message) { }
    }

    /// <summary>A value or state that does not fit the device.</summary>
    public class InvalidArgumentException : MotionLibException
    {
        public InvalidArgumentException(string message) : base(message) { }
    }

    /// <summary>Units that the device cannot convert to its native units.</summary>
    public class ConversionFailedException : MotionLibException
    {
        public ConversionFailedException(string message) : base(message) { }
    }

    /// <summary>
    /// The products the library knows by device.id: their name and how many native units make one
    /// of each unit their axes can be driven in.
    /// </summary>
    internal sealed class Product
    {
        public const int RotaryStageId = 50081;
        public const int ControllerId = 30341;

        private static readonly Dictionary<int, Product> Known = new Dictionary<int, Product>
        {
            { RotaryStageId, new Product("X-RST120AK-03", new Dictionary<Units, double> {
                { Units.Angle_Degrees, 8000 }, { Units.Angle_Radians, 8000 * 180 / Math.PI } }) },
            { ControllerId, new Product("X-MCC2", new Dictionary<Units, double>()) },
        };

        private readonly Dictionary<Units, double> _nativePerUnit;

        private Product(string name, Dictionary<Units, double> nativePerUnit)
        {
            Name = name;
            _nativePerUnit = nativePerUnit;
        }

        public string Name { get; }

        public static Product Find(int deviceId) =>
            Known.TryGetValue(deviceId, out var product) ? product : new Product("Unknown device " + deviceId, new Dictionary<Units, double>());

        public double NativePerUnit(Units unit)
        {
            if (unit == Units.Native) return 1;
            if (_nativePerUnit.TryGetValue(unit, out var factor)) return factor;
            throw new ConversionFailedException(Name + " cannot be driven in " + unit + ".");
        }
    }
}
