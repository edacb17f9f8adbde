/*
 * Drives a serial-connected controller over one of two protocols, and holds two plain data types
 * for controller messages and control-loop tuning values. Callers set port, baud rate, address and
 * protocol, then call init, which builds and starts the protocol-specific device object and
 * launches a background thread that calls poll repeatedly. Commands use a register handshake: the
 * code and arguments are written from register 0, the controller clears register 0 when finished,
 * and the result is read from register 1. Calls that touch the device lock on the device object,
 * so they run one at a time.
 */
namespace VelmeRel.Devices
{
	public class PLC : global::System.IDisposable
	{
		public enum PLCProtocol
		{
			MODBUS = 0,
			MEWTOCOL = 1
		}

		/// <summary>
		/// Milliseconds slept between status reads in commandWait, which also adds this value to
		/// the elapsed count on each retry.
		/// </summary>
		protected static uint actionRetryRateMs;

		/// <summary>
		/// The limit of 19 plus one slot for the command code fills exactly the 20-register
		/// commandBlockSize.
		/// </summary>
		protected static uint maxArgs;

		protected uint _timeOut = 1000u;

		/// <summary>
		/// Number of zero registers written from register 0 to clear the command slot after an
		/// error or a timeout.
		/// </summary>
		protected static uint commandBlockSize;

		protected static uint mb_Command;

		protected string _port;

		protected global::VelmeRel.PortIO.SerialIO.BaudRateValue _baud;

		protected byte _addr;

		protected global::VelmeRel.Devices.PLC.PLCProtocol _protocol;

		protected global::VelmeRel.Modbus.PanasonicDevice _device;

		protected float _pollingFrequency;

		protected bool _stopPolling;

		protected global::System.Threading.Thread _pollingThread;

		protected bool _initialized;

		public PLC(string serialPort, global::VelmeRel.PortIO.SerialIO.BaudRateValue baudRate, byte modbusDeviceAddress, global::VelmeRel.Devices.PLC.PLCProtocol protocol)
		{
			_port = serialPort;
			_baud = baudRate;
			_addr = modbusDeviceAddress;
			_protocol = protocol;
			_device = null;
			_stopPolling = false;
			_pollingFrequency = 1f;
			_pollingThread = null;
			_initialized = false;
		}

		/// <summary>
		/// _protocol is not assigned here, so it keeps its default value of 0, which is MODBUS.
		/// </summary>
		public PLC()
		{
			_port = "COM1";
			_baud = (global::VelmeRel.PortIO.SerialIO.BaudRateValue)16;
			_addr = 1;
			_device = null;
			_stopPolling = false;
			_pollingFrequency = 1f;
			_pollingThread = null;
			_initialized = false;
		}

		private void ReleaseOnFinalize()
		{
			shutdown();
		}

		private void ReleaseOnDispose()
		{
			shutdown();
		}

		/// <summary>
		/// This must run before any command or var call, because those calls lock on _device, and
		/// locking on a null reference throws ArgumentNullException.
		/// </summary>
		public virtual void init()
		{
			if (_protocol == global::VelmeRel.Devices.PLC.PLCProtocol.MEWTOCOL)
			{
				_device = new global::VelmeRel.Modbus.PanasonicMewtocolDevice(_port, _baud, (int)_addr);
			}
			else
			{
				_device = new global::VelmeRel.Modbus.PanasonicModbusDevice(_port, _baud, (int)_addr);
			}
			_device.Init();
			_stopPolling = false;
			global::System.Threading.Thread thread = new global::System.Threading.Thread(new global::System.Threading.ThreadStart(_polling_thread));
			_pollingThread = thread;
			// As a background thread, the poller does not keep the process alive if shutdown is
			// never called.
			thread.IsBackground = true;
			_pollingThread.Start();
			_initialized = true;
		}

		/// <summary>
		/// After setting the stop flag, Join waits for the poller to finish its current sleep, so
		/// this call can block for up to one polling period.
		/// </summary>
		public virtual void shutdown()
		{
			global::System.Threading.Thread thread = _pollingThread;
			if (thread != null && thread.IsAlive)
			{
				_stopPolling = true;
				_pollingThread.Join();
				_pollingThread = null;
			}
			global::VelmeRel.Modbus.PanasonicDevice device = _device;
			if (device != null)
			{
				device.ShutDown();
				_device = null;
			}
			_initialized = false;
		}

		public string Port
		{
			get { return _port; }
			set { _port = value; }
		}

		public global::VelmeRel.PortIO.SerialIO.BaudRateValue BaudRate
		{
			get { return _baud; }
			set { _baud = value; }
		}

		public byte ModbusDeviceAddress
		{
			get { return _addr; }
			set { _addr = value; }
		}

		public global::VelmeRel.Modbus.PanasonicDevice ModbusDevice
		{
			get { return _device; }
			set { _device = value; }
		}

		/// <summary>
		/// The base version does nothing, so the polling thread only idles unless a subclass
		/// overrides this method.
		/// </summary>
		public virtual void poll()
		{
		}

		public float PollingFrequency
		{
			get { return _pollingFrequency; }
			set { _pollingFrequency = value; }
		}

		public bool Initialized
		{
			[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
			get { return _initialized; }
		}

		public virtual short command(uint name, params short[] args)
		{
			return command_v(name, args);
		}

		/// <summary>
		/// The first commandWait waits until any earlier command has cleared register 0, and the
		/// second waits for this command to finish. Monitor locks are reentrant, so the nested lock
		/// in commandWait succeeds on the same thread. For example, name 7 with args {3, 4} writes
		/// {7, 3, 4} starting at register 0.
		/// </summary>
		public virtual short command_v(uint name, short[] args)
		{
			if ((uint)args.Length > maxArgs)
			{
				throw new global::System.ArgumentException("Too many arguments passed to PLC, the maximum number of arguments is " + maxArgs.ToString());
			}
			lock (_device)
			{
				commandWait();
				short[] block = new short[args.Length + 1];
				block[0] = (short)name;
				for (int index = 0; index < args.Length; index++)
				{
					block[index + 1] = args[index];
				}
				_device.Write((short)0, block);
				commandWait();
				return _device.Read((short)1);
			}
		}

		public virtual short[] command_nret(uint name, uint nret, params short[] args)
		{
			return command_v_nret(name, nret, args);
		}

		public virtual short[] command_v_nret(uint name, uint nret, short[] args)
		{
			if ((uint)args.Length > maxArgs)
			{
				throw new global::System.ArgumentException("Too many arguments passed to PLC, the maximum number of arguments is " + maxArgs.ToString());
			}
			lock (_device)
			{
				commandWait();
				short[] block = new short[args.Length + 1];
				block[0] = (short)name;
				for (int index = 0; index < args.Length; index++)
				{
					block[index + 1] = args[index];
				}
				_device.Write((short)0, block);
				commandWait();
				// With nret of 0, the command still runs and is awaited, but nothing is read back.
				if (nret == 0u)
				{
					return null;
				}
				return _device.Read((short)1, (int)nret);
			}
		}

		/// <summary>
		/// These accessors read or write a single register directly, with no command handshake.
		/// </summary>
		public virtual void @var(uint address, short value)
		{
			lock (_device)
			{
				_device.Write((short)address, value);
			}
		}

		public virtual short @var(uint address)
		{
			lock (_device)
			{
				return _device.Read((short)address);
			}
		}

		/// <summary>
		/// A status of 0 means the controller is idle, and -1 means it rejected the command. Any
		/// other value causes a retry. On either failure path the command block is zeroed before
		/// throwing, so the next command does not time out on a stale code.
		/// </summary>
		public virtual void commandWait()
		{
			uint elapsed = 0u;
			int status = 0;
			// The wait is measured by counting sleeps, not by a clock. With a 250 ms retry rate
			// and a 1000 ms timeout it polls about four times before giving up.
			while (elapsed < _timeOut)
			{
				lock (_device)
				{
					status = _device.Read((short)0);
					if (status == 0)
					{
						return;
					}
					if (status == -1)
					{
						ModbusDevice.Write((short)0, new short[commandBlockSize]);
						throw new global::System.NotSupportedException("PLC returned an error: command unsupported");
					}
					global::System.Threading.Thread.Sleep((int)actionRetryRateMs);
					elapsed += actionRetryRateMs;
				}
			}
			ModbusDevice.Write((short)0, new short[commandBlockSize]);
			throw new global::System.TimeoutException("Timed out after " + elapsed.ToString() + " waiting for PLC to process previous command " + status.ToString() + ".");
		}

		protected virtual void _polling_thread()
		{
			while (!_stopPolling)
			{
				poll();
				// A frequency of 1 sleeps 1000 ms between polls, and a frequency of 4 sleeps 250
				// ms.
				global::System.Threading.Thread.Sleep((int)(1000d / _pollingFrequency));
			}
		}

		/// <summary>
		/// Both the disposing path and the finalizing path end in shutdown, which is safe to repeat
		/// because it checks the thread and the device for null.
		/// </summary>
		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected virtual void Dispose([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				ReleaseOnDispose();
			}
			else
			{
				ReleaseOnFinalize();
			}
		}

		public void Dispose()
		{
			Dispose(true);
			global::System.GC.SuppressFinalize(this);
		}

		static PLC()
		{
			mb_Command = 0u;
			commandBlockSize = 20u;
			maxArgs = 19u;
			actionRetryRateMs = 250u;
		}
	}

	public class PLCMessage
	{
		protected uint _code;

		protected string _msg;

		protected uint _level;

		/// <summary>
		/// Level 1 formats as an error and level 2 as a warning in ToString.
		/// </summary>
		public PLCMessage(uint code, uint level, string msg)
		{
			_code = code;
			_level = level;
			_msg = msg;
		}

		/// <summary>
		/// When rhs is null, every field keeps its default, so _msg stays null rather than "unknown
		/// alarm".
		/// </summary>
		public PLCMessage(global::VelmeRel.Devices.PLCMessage rhs)
		{
			if (rhs != null)
			{
				_code = rhs._code;
				_level = rhs._level;
				_msg = rhs._msg;
			}
		}

		public PLCMessage()
		{
			_code = 0u;
			_level = 0u;
			_msg = "unknown alarm";
		}

		public uint Code
		{
			get { return _code; }
			set { _code = value; }
		}

		public string Message
		{
			get { return _msg; }
			set { _msg = value; }
		}

		public uint Level
		{
			get { return _level; }
			set { _level = value; }
		}

		/// <summary>
		/// For example, code 5, level 2 and the message "low" give "warning (5): low", while level
		/// 3 gives "message (5), level 3: low".
		/// </summary>
		public override string ToString()
		{
			uint level = _level;
			if (level == 1u)
			{
				return string.Format("error ({0}): {1}", _code.ToString(), _msg);
			}
			if (level == 2u)
			{
				return string.Format("warning ({0}): {1}", _code.ToString(), _msg);
			}
			return string.Format("message ({0}), level {1}: {2}", _code.ToString(), level, _msg);
		}
	}

	public class PLCLoopParameters
	{
		protected ushort _loop;

		protected float _p;

		protected float _i;

		protected float _d;

		protected float _maxPowerOut;

		/// <summary>
		/// Unlike the PLCMessage copy constructor, this one has no null check, so a null rhs throws
		/// NullReferenceException.
		/// </summary>
		public PLCLoopParameters(global::VelmeRel.Devices.PLCLoopParameters rhs)
		{
			_loop = rhs._loop;
			_p = rhs._p;
			_i = rhs._i;
			_d = rhs._d;
			_maxPowerOut = rhs._maxPowerOut;
		}

		public PLCLoopParameters(ushort loop, float p, float i, float d, float maxPowerOut)
		{
			_loop = loop;
			_p = p;
			_i = i;
			_d = d;
			_maxPowerOut = maxPowerOut;
		}

		public PLCLoopParameters()
		{
			_loop = 0;
			_p = 1f;
			_i = 1f;
			_d = 1f;
			_maxPowerOut = 100f;
		}

		public ushort Loop
		{
			get { return _loop; }
			set { _loop = value; }
		}

		public float P
		{
			get { return _p; }
			set { _p = value; }
		}

		public float I
		{
			get { return _i; }
			set { _i = value; }
		}

		public float D
		{
			get { return _d; }
			set { _d = value; }
		}

		public float MaxPowerOut
		{
			get { return _maxPowerOut; }
			set { _maxPowerOut = value; }
		}
	}
}
