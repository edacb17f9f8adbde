// Stand-in for the Mimelia.Motion device library (not served by any registry): an ASCII-protocol
// connection over a serial port of the VelmeRel.PortIO stand-in.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using VelmeRel.PortIO;

namespace Mimelia.Motion.Ascii
{
    public class Connection
    {
        private readonly SerialIO _port;
        private readonly object _sync = new object();

        private Connection(SerialIO port)
        {
            _port = port;
        }

        /// <summary>Opens PortName at BaudRate bits per second (8 data bits, no parity, one stop bit).</summary>
        public static Connection OpenSerialPort(string portName, int baudRate = 115200)
        {
            var settings = new SerialIO.PortSettings
            {
                BaudRate = (SerialIO.BaudRateValue)Enum.Parse(typeof(SerialIO.BaudRateValue), "br" + baudRate + "_bps"),
                DataBits = SerialIO.DataBitsValue._8,
                Parity = System.IO.Ports.Parity.None,
                StopBits = System.IO.Ports.StopBits.One,
            };
            var port = new SerialIO(portName, settings);
            try
            {
                port.Init();
            }
            catch (Exception ex)
            {
                throw new ConnectionFailedException("Cannot open " + portName + ": " + ex.Message, ex);
            }
            return new Connection(port);
        }

        /// <summary>Asks every device on the port for its serial number and returns one Device per answer.</summary>
        public Device[] DetectDevices()
        {
            var answers = new List<Reply>();
            lock (_sync)
            {
                _port.Transmit("/get system.serial\r\n", 100);
                while (true)
                {
                    try
                    {
                        answers.Add(Reply.Parse(_port.Receive('\n', 100)));
                    }
                    catch (SerialIO.Exceptions.NoBytesReceived)
                    {
                        break;
                    }
                }
            }
            return answers.Select(a => new Device(this, a.DeviceAddress, long.Parse(a.Data, CultureInfo.InvariantCulture))).ToArray();
        }

        public void Close()
        {
            lock (_sync) _port.ShutDown();
        }

        /// <summary>Sends Command to one device and axis (0 for the device) and returns its reply.</summary>
        internal Reply Request(int deviceAddress, int axisNumber, string command)
        {
            Reply reply;
            lock (_sync)
            {
                _port.Transmit("/" + deviceAddress + " " + axisNumber + " " + command + "\r\n", 100);
                try
                {
                    reply = Reply.Parse(_port.Receive('\n', 1000));
                }
                catch (SerialIO.Exceptions.NoBytesReceived)
                {
                    throw new RequestTimeoutException("Device " + deviceAddress + " did not answer \"" + command + "\".");
                }
            }
            if (reply.Rejected) throw new CommandFailedException(command, reply.Data);
            return reply;
        }
    }

    /// <summary>A reply line: "@01 1 OK IDLE -- 1234".</summary>
    internal sealed class Reply
    {
        public int DeviceAddress;
        public int AxisNumber;
        public bool Rejected;
        public bool Busy;
        public string WarningFlag;
        public string Data;

        public static Reply Parse(string line)
        {
            var fields = line.Trim().Split(new[] { ' ' }, 6, StringSplitOptions.RemoveEmptyEntries);
            if (fields.Length < 5 || !fields[0].StartsWith("@")) throw new MotionLibException("Invalid reply: " + line);
            return new Reply
            {
                DeviceAddress = int.Parse(fields[0].Substring(1), CultureInfo.InvariantCulture),
                AxisNumber = int.Parse(fields[1], CultureInfo.InvariantCulture),
                Rejected = fields[2] == "RJ",
                Busy = fields[3] == "BUSY",
                WarningFlag = fields[4],
                Data = fields.Length > 5 ? fields[5] : "",
            };
        }

        public double Number()
        {
            return double.Parse(Data, CultureInfo.InvariantCulture);
        }
    }
}
