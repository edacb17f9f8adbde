// Stand-in for Mimelia motion devices (simulated in process, no hardware): a device that answers
// Mimelia's ASCII protocol on a simulated serial port of the VelmeRel.PortIO stand-in, with axes that
// move in time between their limits. Factories give the X-RST120AK-03 rotary stage that MimeliaRS
// drives and the two-axis lockstep controller with LSM stages that MimeliaXMCC drives.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using VelmeRel.PortIO;

namespace Mimelia.Motion.Simulation
{
    public class SimulatedDevice : ISimulatedSerialDevice
    {
        public const string DefaultFirmware = "7.39.16071";

        private readonly Stopwatch _clock = Stopwatch.StartNew();
        private readonly SimulatedAxis[] _axes;
        private readonly int _deviceId;
        private readonly long _serialNumber;
        private readonly FirmwareVersion _firmware;
        private int _systemAccess = 1;
        private int[] _lockstepAxes;

        public SimulatedDevice(int deviceId, long serialNumber, string firmwareVersion, params SimulatedAxis[] axes)
        {
            _deviceId = deviceId;
            _serialNumber = serialNumber;
            _firmware = FirmwareVersion.Parse(firmwareVersion);
            _axes = axes;
        }

        /// <summary>The device's address in a daisy chain; commands to other addresses get no answer.</summary>
        public int Address { get; set; } = 1;

        /// <summary>The X-RST120AK-03 rotary stage: 8000 native units a degree, travel 0 to 359 degrees, resting at 10 degrees unhomed.</summary>
        public static SimulatedDevice RotaryStage(long serialNumber, string firmwareVersion = DefaultFirmware) =>
            new SimulatedDevice(Product.RotaryStageId, serialNumber, firmwareVersion,
                new SimulatedAxis(0, 359 * 8000, 10 * 8000, 1638400, 163840));

        /// <summary>
        /// The X-MCC controller with AxisCount LSM stages of PeripheralId (70770: 100 mm, 70735: 50 mm;
        /// 0.047625 um a native unit), each resting 10000 native units from home, unhomed and not in lockstep.
        /// </summary>
        public static SimulatedDevice LockstepController(long serialNumber, int peripheralId = 70770, int axisCount = 2) =>
            new SimulatedDevice(Product.ControllerId, serialNumber, DefaultFirmware,
                Enumerable.Range(1, axisCount).Select(i => new SimulatedAxis(peripheralId, peripheralId == 70735 ? 1049868 : 2099737, 10000, 153600, 21845)).ToArray());

        public string Respond(string line)
        {
            if (!line.StartsWith("/")) return null;
            var tokens = line.Substring(1).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            int address = 0, axis = 0;
            if (tokens.Count > 0 && int.TryParse(tokens[0], out address))
            {
                tokens.RemoveAt(0);
                if (tokens.Count > 0 && int.TryParse(tokens[0], out axis)) tokens.RemoveAt(0);
            }
            if (address != 0 && address != Address) return null;

            double now = _clock.Elapsed.TotalSeconds;
            foreach (var a in _axes) a.Update(now);
            bool ok = true;
            string data;
            try
            {
                if (axis < 0 || axis > _axes.Length) throw new Rejection("BADAXIS");
                data = Execute(axis, tokens, now);
            }
            catch (Rejection r)
            {
                ok = false;
                data = r.Reason;
            }
            catch (ArgumentException)
            {
                ok = false;
                data = "BADCOMMAND";
            }
            var addressed = Targets(axis);
            string warning = addressed.Any(a => !a.Homed) ? "WR" : "--";
            string status = addressed.Any(a => a.Moving) ? "BUSY" : "IDLE";
            return "@" + Address.ToString("00") + " " + axis + " " + (ok ? "OK" : "RJ") + " " + status + " " + warning + " " + data + "\r\n";
        }

        private string Execute(int axis, List<string> tokens, double now)
        {
            if (tokens.Count == 0) return "0";
            var targets = Targets(axis);
            switch (tokens[0])
            {
                case "get" when tokens.Count == 2:
                    return Get(axis, tokens[1]);
                case "set" when tokens.Count == 3:
                    Set(targets, tokens[1], Number(tokens[2]));
                    return "0";
                case "home" when tokens.Count == 1:
                    foreach (var a in targets) a.Start(0, a.Settings["limit.approach.maxspeed"], now, true);
                    return "0";
                case "move":
                    Move(targets, tokens.Skip(1).ToList(), now, null);
                    return "0";
                case "stop" when tokens.Count == 1:
                    foreach (var a in targets) a.Stop();
                    return "0";
                case "axis" when tokens.Count == 2 && tokens[1] == "restore":
                    foreach (var a in targets) a.Restore();
                    return "0";
                case "warnings" when tokens.Count == 1 || (tokens.Count == 2 && tokens[1] == "clear"):
                    // WR (no reference position) is the one warning simulated; homing clears it.
                    return targets.Any(a => !a.Homed) ? "01 WR" : "00";
                case "lockstep" when tokens.Count >= 3 && tokens[1] == "1":
                    return Lockstep(tokens.Skip(2).ToList(), now);
                default:
                    throw new Rejection("BADCOMMAND");
            }
        }

        private string Lockstep(List<string> command, double now)
        {
            if (command[0] == "setup" && command.Count == 4 && command[1] == "enable")
            {
                int first = (int)Number(command[2]), second = (int)Number(command[3]);
                if (first == second || Math.Min(first, second) < 1 || Math.Max(first, second) > _axes.Length) throw new Rejection("BADDATA");
                _lockstepAxes = new[] { first, second };
                return "0";
            }
            if (command[0] == "setup" && command.Count == 2 && command[1] == "disable")
            {
                _lockstepAxes = null;
                return "0";
            }
            // Every other lockstep command needs the group to be set up.
            if (_lockstepAxes == null) throw new Rejection("BADDATA");
            var group = _lockstepAxes.Select(n => _axes[n - 1]).ToList();
            switch (command[0])
            {
                case "print" when command.Count == 1:
                    return string.Join(" ", _lockstepAxes);
                case "home" when command.Count == 1:
                    foreach (var a in group) a.Start(0, a.Settings["limit.approach.maxspeed"], now, true);
                    return "0";
                case "stop" when command.Count == 1:
                    foreach (var a in group) a.Stop();
                    return "0";
                case "move":
                    // The group keeps its offsets: an absolute move places the first axis of the group.
                    Move(group, command.Skip(1).ToList(), now, group[0]);
                    return "0";
                default:
                    throw new Rejection("BADCOMMAND");
            }
        }

        /// <summary>"abs P [S]", "rel D [S]" or "vel S"; S in the protocol's velocity units. A target beyond a limit is refused.</summary>
        private static void Move(List<SimulatedAxis> axes, List<string> args, double now, SimulatedAxis primary)
        {
            if (args.Count < 2 || args.Count > 3 || (args[0] == "vel" && args.Count != 2)) throw new Rejection("BADCOMMAND");
            double value = Number(args[1]);
            double? speed = args.Count == 3 ? Number(args[2]) : (double?)null;
            var moves = new List<Tuple<SimulatedAxis, double, double>>();
            foreach (var a in axes)
            {
                switch (args[0])
                {
                    case "abs":
                        moves.Add(Tuple.Create(a, primary == null ? value : a.Position + value - primary.Position, speed ?? a.Settings["maxspeed"]));
                        break;
                    case "rel":
                        moves.Add(Tuple.Create(a, a.Position + value, speed ?? a.Settings["maxspeed"]));
                        break;
                    case "vel":
                        moves.Add(Tuple.Create(a, value > 0 ? a.Settings["limit.max"] : a.Settings["limit.min"], Math.Abs(value)));
                        break;
                    default:
                        throw new Rejection("BADCOMMAND");
                }
            }
            foreach (var m in moves)
            {
                if (m.Item2 < m.Item1.Settings["limit.min"] || m.Item2 > m.Item1.Settings["limit.max"] || m.Item3 < 0) throw new Rejection("BADDATA");
            }
            foreach (var m in moves)
            {
                if (m.Item3 == 0) m.Item1.Stop();
                else m.Item1.Start(m.Item2, m.Item3, now, false);
            }
        }

        private string Get(int axis, string setting)
        {
            switch (setting)
            {
                case "device.id": return _deviceId.ToString(CultureInfo.InvariantCulture);
                case "system.serial": return _serialNumber.ToString(CultureInfo.InvariantCulture);
                case "system.axiscount": return _axes.Length.ToString(CultureInfo.InvariantCulture);
                case "system.access": return _systemAccess.ToString(CultureInfo.InvariantCulture);
                case "system.uptime": return ((long)_clock.Elapsed.TotalMilliseconds).ToString(CultureInfo.InvariantCulture);
                case "version": return _firmware.Major + "." + _firmware.Minor.ToString("00");
                case "version.build": return _firmware.Build.ToString(CultureInfo.InvariantCulture);
            }
            return string.Join(" ", Targets(axis).Select(a => Format(a.Get(setting))));
        }

        private void Set(List<SimulatedAxis> targets, string setting, double value)
        {
            if (setting == "system.access")
            {
                if (value != 1 && value != 2) throw new Rejection("BADDATA");
                _systemAccess = (int)value;
                return;
            }
            foreach (var a in targets) a.Set(setting, value);
        }

        private List<SimulatedAxis> Targets(int axis) =>
            axis == 0 || axis > _axes.Length ? _axes.ToList() : new List<SimulatedAxis> { _axes[axis - 1] };

        private static double Number(string text)
        {
            if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var value)) throw new Rejection("BADDATA");
            return value;
        }

        private static string Format(double value) => value.ToString("0.###", CultureInfo.InvariantCulture);

        private sealed class Rejection : Exception
        {
            public Rejection(string reason) { Reason = reason; }
            public string Reason { get; }
        }
    }

    /// <summary>
    /// One simulated axis: its settings in native units and a position that moves towards its target
    /// at its speed (protocol velocity units / 1.6384 native units a second) while time passes.
    /// </summary>
    public class SimulatedAxis
    {
        private const double VelocityScale = 1.6384;
        private readonly Dictionary<string, double> _defaults;
        private double _target, _speed, _last;
        private bool _homing;

        public SimulatedAxis(int peripheralId, double limitMax, double position, double maxSpeed, double approachSpeed)
        {
            PeripheralId = peripheralId;
            Position = position;
            _defaults = new Dictionary<string, double>
            {
                ["limit.min"] = 0, ["limit.max"] = limitMax, ["maxspeed"] = maxSpeed, ["accel"] = 205,
                ["limit.approach.maxspeed"] = approachSpeed, ["driver.dir"] = 0, ["encoder.dir"] = 0, ["knob.enable"] = 1,
            };
            Settings = new Dictionary<string, double>(_defaults);
        }

        public int PeripheralId { get; }
        public double Position { get; private set; }
        public bool Homed { get; private set; }
        public bool Moving { get; private set; }
        internal Dictionary<string, double> Settings { get; private set; }

        internal double Get(string setting)
        {
            if (setting == "pos") return Math.Round(Position);
            if (setting == "peripheral.id") return PeripheralId;
            if (Settings.TryGetValue(setting, out var value)) return value;
            throw new ArgumentException(setting);
        }

        internal void Set(string setting, double value)
        {
            if (setting == "pos") Position = value;
            else if (Settings.ContainsKey(setting)) Settings[setting] = value;
            else throw new ArgumentException(setting);
        }

        internal void Start(double target, double speed, double now, bool homing)
        {
            _target = target;
            _speed = speed / VelocityScale;
            _last = now;
            _homing = homing;
            Moving = true;
        }

        internal void Stop()
        {
            Moving = false;
            _homing = false;
        }

        internal void Restore() => Settings = new Dictionary<string, double>(_defaults);

        internal void Update(double now)
        {
            if (!Moving) return;
            double step = _speed * (now - _last);
            _last = now;
            if (Math.Abs(_target - Position) > step)
            {
                Position += Math.Sign(_target - Position) * step;
                return;
            }
            Position = _target;
            Moving = false;
            if (_homing) Homed = true;
            _homing = false;
        }
    }
}
