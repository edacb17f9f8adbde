// Stand-in for the Mimelia.Motion device library (not served by any registry): a device on an ASCII
// connection, its settings and its saved state.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Mimelia.Motion.Ascii
{
    public class Device
    {
        // The settings a state holds for each axis, in native units.
        private static readonly string[] StateSettings = { "limit.min", "limit.max", "maxspeed", "accel", "limit.approach.maxspeed", "knob.enable" };

        internal Device(Connection connection, int deviceAddress, long serialNumber)
        {
            Connection = connection;
            DeviceAddress = deviceAddress;
            SerialNumber = serialNumber;
            DeviceId = (int)Request(0, "get device.id").Number();
            FirmwareVersion = FirmwareVersion.Parse(Request(0, "get version").Data + "." + Request(0, "get version.build").Data);
            AxisCount = (int)Request(0, "get system.axiscount").Number();
            Product = Product.Find(DeviceId);
            Settings = new DeviceSettings(this);
        }

        public Connection Connection { get; }
        public int DeviceAddress { get; }
        public long SerialNumber { get; }
        public int DeviceId { get; }
        public string Name => Product.Name;
        public FirmwareVersion FirmwareVersion { get; }
        public int AxisCount { get; }
        public DeviceSettings Settings { get; }
        internal Product Product { get; }

        public Axis GetAxis(int axisNumber)
        {
            if (axisNumber < 1 || axisNumber > AxisCount) throw new ArgumentOutOfRangeException(nameof(axisNumber), "Device " + Name + " has axes 1 to " + AxisCount + ".");
            return new Axis(this, axisNumber);
        }

        /// <summary>The device's identity and the settings of each axis, as a JSON document.</summary>
        public string GetState()
        {
            var axes = new JArray();
            for (int axis = 1; axis <= AxisCount; axis++)
            {
                var settings = new JObject();
                foreach (var name in StateSettings) settings[name] = Request(axis, "get " + name).Number();
                axes.Add(new JObject { ["peripheralId"] = (int)Request(axis, "get peripheral.id").Number(), ["settings"] = settings });
            }
            return new JObject { ["deviceId"] = DeviceId, ["firmwareVersion"] = FirmwareVersion.ToString(), ["axes"] = axes }.ToString();
        }

        /// <summary>
        /// Loads a state from GetState (or a file in its form, which may hold fewer settings). The state
        /// must come from a device with the same device id, firmware version and peripheral ids.
        /// </summary>
        public void SetState(string state)
        {
            var root = JObject.Parse(state);
            if ((int)root["deviceId"] != DeviceId || (string)root["firmwareVersion"] != FirmwareVersion.ToString())
                throw new InvalidArgumentException("The state is for device " + root["deviceId"] + " firmware " + root["firmwareVersion"] + ", not " + DeviceId + " firmware " + FirmwareVersion + ".");
            var axes = (JArray)root["axes"];
            if (axes.Count > AxisCount) throw new InvalidArgumentException("The state has " + axes.Count + " axes; the device has " + AxisCount + ".");
            for (int i = 0; i < axes.Count; i++)
            {
                if ((int)axes[i]["peripheralId"] != (int)Request(i + 1, "get peripheral.id").Number())
                    throw new InvalidArgumentException("The state of axis " + (i + 1) + " is for another peripheral.");
            }
            for (int i = 0; i < axes.Count; i++)
            {
                foreach (var setting in ((JObject)axes[i]["settings"]).Properties())
                    Request(i + 1, "set " + setting.Name + " " + ((double)setting.Value).ToString(CultureInfo.InvariantCulture));
            }
        }

        internal Reply Request(int axisNumber, string command) => Connection.Request(DeviceAddress, axisNumber, command);
    }

    /// <summary>Reads and writes settings; those that hold a position convert from and to Units.</summary>
    public abstract class SettingsBase
    {
        private static readonly HashSet<string> PositionSettings = new HashSet<string> { "pos", "limit.min", "limit.max" };

        private readonly Device _device;
        private readonly int _axisNumber;

        internal SettingsBase(Device device, int axisNumber)
        {
            _device = device;
            _axisNumber = axisNumber;
        }

        public double Get(string setting, Units unit = Units.Native) =>
            _device.Request(_axisNumber, "get " + setting).Number() / NativePerUnit(setting, unit);

        public void Set(string setting, double value, Units unit = Units.Native)
        {
            var native = value * NativePerUnit(setting, unit);
            _device.Request(_axisNumber, "set " + setting + " " + Math.Round(native).ToString(CultureInfo.InvariantCulture));
        }

        private double NativePerUnit(string setting, Units unit)
        {
            if (unit != Units.Native && !PositionSettings.Contains(setting)) throw new ConversionFailedException("Setting " + setting + " is read and written in native units only.");
            return _device.Product.NativePerUnit(unit);
        }
    }

    public class DeviceSettings : SettingsBase
    {
        internal DeviceSettings(Device device) : base(device, 0) { }
    }

    public class AxisSettings : SettingsBase
    {
        internal AxisSettings(Device device, int axisNumber) : base(device, axisNumber) { }
    }
}
