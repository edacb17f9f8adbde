/*
 * Drives the PLC class against a simulated station on a named port. The tests check that init
 * connects through the device type for each protocol, and that commands, return values and
 * variables pass through the station's registers. They check that shutdown stops the polling
 * thread and closes the device. They also check that a rejected or timed-out command leaves
 * registers 0 to 19 zeroed, and that more than nineteen arguments are refused before anything is
 * written.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using VelmeRel.Devices;
using VelmeRel.Modbus;
using Xunit;
using BaudRate = VelmeRel.PortIO.SerialIO.BaudRateValue;

namespace Devices.Tests
{
    public class PlcTests
    {
        // A PLC as its users derive it: poll() runs on the polling thread.
        private class PolledPlc : PLC
        {
            /// <summary>
            /// Updated with Interlocked because poll() runs on the polling thread while the test
            /// reads the count from its own thread.
            /// </summary>
            public int Polls;

            public PolledPlc(string port, PLCProtocol protocol) : base(port, BaudRate.br115200_bps, 1, protocol)
            {
                PollingFrequency = 50f;
            }

            public override void poll()
            {
                Interlocked.Increment(ref Polls);
            }
        }

        /// <summary>
        /// The values 1 to 19, so element 18 holds 19; nineteen is the largest argument count the
        /// limit test accepts.
        /// </summary>
        private static readonly short[] NineteenArguments = Enumerable.Range(1, 19).Select(i => (short)i).ToArray();

        [Theory]
        [InlineData(PLC.PLCProtocol.MODBUS, typeof(PanasonicModbusDevice))]
        [InlineData(PLC.PLCProtocol.MEWTOCOL, typeof(PanasonicMewtocolDevice))]
        public void InitExchangesValuesThroughTheRegisterBlockAndShutdownStopsIt(PLC.PLCProtocol protocol, Type deviceType)
        {
            // A distinct port name per protocol case keeps the two theory runs from sharing one
            // simulated station.
            var port = "COM-" + protocol;
            var station = SimulatedPlc.Station(port);
            // The PLC program: 7 adds its first two arguments, 8 doubles its first three.
            station.DefineCommand(7, a => new[] { (short)(a[0] + a[1]) });
            station.DefineCommand(8, a => new[] { (short)(2 * a[0]), (short)(2 * a[1]), (short)(2 * a[2]) });
            var plc = new PolledPlc(port, protocol);

            plc.init();
            Assert.True(plc.Initialized);
            Assert.IsType(deviceType, plc.ModbusDevice);
            // Command 7 adds 40 and 2, giving 42 through the station's definition above.
            Assert.Equal(42, plc.command(7, 40, 2));
            // The 3 is the number of values to return; command 8 doubles 1, 2 and 3 into 2, 4 and
            // 6.
            Assert.Equal(new short[] { 2, 4, 6 }, plc.command_nret(8, 3, 1, 2, 3));
            plc.var(100, 1234);
            Assert.Equal(1234, station.Read(100, 1)[0]);
            station.Write(101, new short[] { -5 });
            Assert.Equal(-5, plc.var(101));
            plc.commandWait();
            // Waiting for more than one poll shows the polling thread keeps running after init
            // rather than polling once.
            Assert.True(SpinWait.SpinUntil(() => Volatile.Read(ref plc.Polls) > 1, 5000));

            // Kept before shutdown because shutdown clears ModbusDevice, and the closed state is
            // then checked on this reference.
            var device = plc.ModbusDevice;
            plc.shutdown();
            // The count is read after shutdown; if it is unchanged 100 ms later, the polling
            // thread has stopped.
            var polls = Volatile.Read(ref plc.Polls);
            Thread.Sleep(100);
            Assert.Equal(polls, Volatile.Read(ref plc.Polls));
            Assert.False(plc.Initialized);
            Assert.Null(plc.ModbusDevice);
            Assert.False(device.IsOpen);
        }

        [Fact]
        public void UnsupportedOrUnfinishedCommandClearsAllTwentyRegistersOfTheBlock()
        {
            var station = SimulatedPlc.Station("COM-errors");
            var plc = new PLC("COM-errors", BaudRate.br115200_bps, 1, PLC.PLCProtocol.MODBUS);
            plc.init();

            Assert.Throws<NotSupportedException>(() => plc.command(99, NineteenArguments));
            // Even a rejected command code leaves all twenty registers of the block at zero.
            Assert.Equal(new short[20], station.Read(0, 20));

            station.Running = false;
            var watch = Stopwatch.StartNew();
            // With the station not running, the command waits out its timeout, about one second by
            // the bounds and the message checked below.
            var timeout = Assert.Throws<TimeoutException>(() => plc.command(5, NineteenArguments));
            Assert.InRange(watch.ElapsedMilliseconds, 900, 5000);
            Assert.StartsWith("Timed out after 1000 ", timeout.Message);
            Assert.Equal(new short[20], station.Read(0, 20));
            plc.shutdown();
        }

        [Fact]
        public void ArgumentLimitAndNoReturnValues()
        {
            var station = SimulatedPlc.Station("COM-rules");
            station.DefineCommand(3, a => new[] { (short)(a[18] + 1) });
            var plc = new PLC("COM-rules", BaudRate.br115200_bps, 1, PLC.PLCProtocol.MEWTOCOL);
            plc.init();

            // Twenty arguments exceed the limit and are refused, so register 0 is never written.
            Assert.Throws<ArgumentException>(() => plc.command(3, new short[20]));
            Assert.Equal(0, station.Read(0, 1)[0]);
            // Command 3 returns its nineteenth argument plus one: 19 + 1 = 20.
            Assert.Equal(20, plc.command(3, NineteenArguments));
            // With zero return values requested, the call returns null, but the command still ran,
            // as its result 20 in register 1 shows.
            Assert.Null(plc.command_nret(3, 0, NineteenArguments));
            Assert.Equal(20, station.Read(1, 1)[0]);
            plc.shutdown();
        }
    }
}
