// Stand-in for the hidapi library (com.codeminders.hidapi), not the library itself: only the
// members the SDK calls. Its devices are the simulated receivers of SimulatedReceiver.cs, listed
// from the SIM_RECEIVERS setting; there is no native library to load.
namespace com.codeminders.hidapi
{
	public static class ClassPathLibraryLoader
	{
		/// <summary>Nothing native to load: the devices are simulated.</summary>
		public static bool loadNativeHIDLibrary()
		{
			return true;
		}
	}

	public class HIDManager
	{
		private static HIDManager instance;
		private static readonly object instanceLock = new object();

		private HIDManager()
		{
		}

		public static HIDManager getInstance()
		{
			lock (instanceLock)
			{
				if (instance == null)
				{
					instance = new HIDManager();
				}
				return instance;
			}
		}

		/// <summary>The receivers SIM_RECEIVERS names now; those it no longer names are unplugged.</summary>
		public virtual HIDDeviceInfo[] listDevices()
		{
			System.Collections.Generic.IList<SimulatedReceiver> receivers = SimulatedReceiver.Plug();
			HIDDeviceInfo[] result = new HIDDeviceInfo[receivers.Count];
			for (int i = 0; i < result.Length; i++)
			{
				result[i] = new HIDDeviceInfo(receivers[i]);
			}
			return result;
		}

		public virtual void release()
		{
			lock (instanceLock)
			{
				if (instance == this)
				{
					instance = null;
				}
			}
		}
	}

	public class HIDDeviceInfo
	{
		private readonly SimulatedReceiver receiver;

		internal HIDDeviceInfo(SimulatedReceiver receiver)
		{
			this.receiver = receiver;
		}

		public virtual int getVendor_id()
		{
			return receiver.VendorId;
		}

		public virtual int getProduct_id()
		{
			return receiver.ProductId;
		}

		public virtual string getPath()
		{
			return receiver.Path;
		}

		public virtual string getManufacturer_string()
		{
			return SimulatedReceiver.MANUFACTURER;
		}

		/// <summary>Null when the receiver has been unplugged since it was listed.</summary>
		public virtual HIDDevice open()
		{
			return receiver.IsAttached ? new HIDDevice(receiver) : null;
		}
	}

	public class HIDDevice
	{
		private readonly SimulatedReceiver receiver;
		private volatile bool closed;

		internal HIDDevice(SimulatedReceiver receiver)
		{
			this.receiver = receiver;
		}

		private void check()
		{
			if (closed || !receiver.IsAttached)
			{
				throw new java.io.IOException("Device not connected: " + receiver.Path);
			}
		}

		/// <summary>Byte 0 is the report id; the rest goes to the receiver.</summary>
		public virtual int write(byte[] data)
		{
			check();
			return receiver.Receive(data);
		}

		/// <summary>Copies the next report into buffer and returns its length; 0 on time-out.</summary>
		public virtual int readTimeout(byte[] buffer, int timeoutMillis)
		{
			check();
			return receiver.Read(buffer, timeoutMillis, this);
		}

		public virtual void enableBlocking()
		{
			check();
		}

		public virtual void close()
		{
			closed = true;
		}

		internal bool IsOpen
		{
			get { return !closed && receiver.IsAttached; }
		}
	}
}
