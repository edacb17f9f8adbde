// Stand-in for the Mimelia.Motion device library (not served by any registry): one axis of a device.
using System;
using System.Globalization;
using System.Threading;

namespace Mimelia.Motion.Ascii
{
    public class Axis
    {
        internal Axis(Device device, int axisNumber)
        {
            Device = device;
            AxisNumber = axisNumber;
            Settings = new AxisSettings(device, axisNumber);
        }

        public Device Device { get; }
        public int AxisNumber { get; }
        public AxisSettings Settings { get; }

        public void Home(bool waitUntilIdle = true) => Move("home", waitUntilIdle);

        public void MoveAbsolute(double position, Units unit = Units.Native, bool waitUntilIdle = true) =>
            Move("move abs " + Native(position, unit), waitUntilIdle);

        public void MoveRelative(double position, Units unit = Units.Native, bool waitUntilIdle = true) =>
            Move("move rel " + Native(position, unit), waitUntilIdle);

        public void Stop(bool waitUntilIdle = true) => Move("stop", waitUntilIdle);

        public double GetPosition(Units unit = Units.Native) => Settings.Get("pos", unit);

        /// <summary>An axis without a reference position carries the WR (no reference) warning.</summary>
        public bool IsHomed() => !Device.Request(AxisNumber, "warnings").Data.Contains("WR");

        public bool IsBusy() => Device.Request(AxisNumber, "").Busy;

        public void WaitUntilIdle()
        {
            while (IsBusy()) Thread.Sleep(20);
        }

        private void Move(string command, bool waitUntilIdle)
        {
            Device.Request(AxisNumber, command);
            if (waitUntilIdle) WaitUntilIdle();
        }

        private string Native(double value, Units unit) =>
            Math.Round(value * Device.Product.NativePerUnit(unit)).ToString(CultureInfo.InvariantCulture);
    }
}
