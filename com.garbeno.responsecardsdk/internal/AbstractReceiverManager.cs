/*
 * Keeps a map of attached HID receivers up to date and reports changes to a listener. The
 * constructor validates the license, loads the native HID library, runs one refresh synchronously
 * and then schedules a Timer to repeat it. Each refresh lists HID devices while every attached
 * receiver's semaphore is held, and keys supported devices by a SHA-256 UID. It opens devices not
 * yet attached and records every UID seen, then drops attached receivers whose UID was not seen.
 * The map and UID list are shared between the timer thread and callers of getAllReceivers, close
 * and the channel checks.
 */
using System.Runtime.CompilerServices;
using com.codeminders.hidapi;
using com.garbeno.responsecardsdk;
using com.garbeno.responsecardsdk.receiver;
using java.io;
using java.lang;
using java.util;
using org.apache.commons.codec.digest;
using org.slf4j;

namespace com.garbeno.responsecardsdk.@internal
{
	public abstract class AbstractReceiverManager : object
	{
		/// <summary>
		/// Each run performs one refresh pass on the Timer's background thread through the stored
		/// manager reference.
		/// </summary>
		internal sealed class RefreshReceiversTask : TimerTask
		{
			internal AbstractReceiverManager manager;

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal RefreshReceiversTask(AbstractReceiverManager manager)
			{
				this.manager = manager;
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public override void run()
			{
				manager.refreshAttachedReceivers();
			}
		}

		/// <summary>
		/// Used both as the initial delay and as the repeat period, in milliseconds, of the refresh
		/// timer.
		/// </summary>
		private const int EXECUTION_PERIOD = 1250;

		/// <summary>
		/// Pause in milliseconds after listing devices and before opening new ones. By then the
		/// receivers' semaphores have been released.
		/// </summary>
		private const int HID_DEVICE_WAIT = 750;

		private static Logger LOGGER;

		private const string HID_MANAGER_ERROR = "Error communicating with receiver manager!";

		private ReceiverListener receiverListener;

		private Timer timer;

		/// <summary>
		/// Maps each opened receiver's UID to the receiver object.
		/// </summary>
		private Map attachedReceivers;

		/// <summary>
		/// UIDs of supported devices seen during the current pass. The list is emptied at the end
		/// of each pass.
		/// </summary>
		private List receiverUids;

		private HIDManager hidManager;

		static AbstractReceiverManager()
		{
			LOGGER = LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<AbstractReceiverManager>.Value);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void refreshAttachedReceivers()
		{
			try
			{
				HIDDeviceInfo[] devices = getAllHidDevices();
				Thread.sleep(HID_DEVICE_WAIT);
				// A null device list leaves receiverUids empty, so the removal step below drops
				// every attached receiver.
				if (devices != null)
				{
					for (int i = 0; i < devices.Length; i++)
					{
						filterTurningReceiver(devices[i]);
					}
				}
				// Removal must follow the scan because it deletes each attached receiver whose UID
				// the scan did not record. Clearing afterwards readies the list for the next pass.
				removeAttachedReceivers();
				receiverUids.clear();
			}
			catch (IOException)
			{
				// Both failure kinds are rethrown unchecked with the same message, which lets this
				// method run inside TimerTask.run.
				throw new RuntimeException(HID_MANAGER_ERROR);
			}
			catch (InterruptedException)
			{
				throw new RuntimeException(HID_MANAGER_ERROR);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual List getAllReceivers()
		{
			// Returns a new list, so adding to or removing from it leaves the map unchanged.
			return new ArrayList(attachedReceivers.values());
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private HIDDeviceInfo[] getAllHidDevices()
		{
			List receivers = getAllReceivers();
			bool listed = false;
			HIDDeviceInfo[] result;
			try
			{
				Iterator enumerator = receivers.iterator();
				while (enumerator.hasNext())
				{
					HidReceiver hidReceiver = (HidReceiver)enumerator.next();
					// Each attached receiver's HID semaphore is acquired before listDevices and
					// released after it, whether or not the listing succeeds.
					hidReceiver.acquireHidSemaphore();
				}
				result = hidManager.listDevices();
				listed = true;
			}
			finally
			{
				// If an acquire or listDevices threw, this releases the semaphores before the
				// exception propagates. On success the loop below releases them instead.
				if (!listed)
				{
					Iterator failedEnumerator = receivers.iterator();
					while (failedEnumerator.hasNext())
					{
						((HidReceiver)failedEnumerator.next()).releaseHidSemaphore();
					}
				}
			}
			Iterator enumerator2 = receivers.iterator();
			while (enumerator2.hasNext())
			{
				HidReceiver hidReceiver = (HidReceiver)enumerator2.next();
				hidReceiver.releaseHidSemaphore();
			}
			return result;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void filterTurningReceiver(HIDDeviceInfo d)
		{
			bool opened = false;
			string uid = null;
			HidReceiver02 hidReceiver = null;
			// Only the first matching VID/PID pair is used. Each branch records the UID even for a
			// receiver that is already attached, which keeps it from being removed this pass.
			if (isReceiverSupported(HidReceiver02.VID, HidReceiver02.PID, d))
			{
				uid = generateReceiverUid(d);
				receiverUids.add(uid);
				if (!attachedReceivers.containsKey(uid))
				{
					// Opens only UIDs not yet attached. If open returns null nothing is stored, so
					// the next pass tries again.
					HIDDevice hidDevice = d.open();
					if (hidDevice != null)
					{
						hidReceiver = new HidReceiver02(hidDevice);
						opened = true;
					}
				}
			}
			else if (isReceiverSupported(HidReceiver03.VID, HidReceiver03.PID, d))
			{
				uid = generateReceiverUid(d);
				receiverUids.add(uid);
				if (!attachedReceivers.containsKey(uid))
				{
					HIDDevice hidDevice = d.open();
					if (hidDevice != null)
					{
						hidReceiver = new HidReceiver03(hidDevice);
						opened = true;
					}
				}
			}
			else if (isReceiverSupported(HidReceiver04.VID, HidReceiver04.PID, d))
			{
				uid = generateReceiverUid(d);
				receiverUids.add(uid);
				if (!attachedReceivers.containsKey(uid))
				{
					HIDDevice hidDevice = d.open();
					if (hidDevice != null)
					{
						hidReceiver = new HidReceiver04(hidDevice);
						opened = true;
					}
				}
			}
			// opened is set when a new receiver was opened this pass.
			if (opened)
			{
				attachedReceivers.put(uid, hidReceiver);
				if (receiverListener != null)
				{
					receiverListener.receiverAdded(hidReceiver);
				}
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void removeAttachedReceivers()
		{
			// Keys are copied to an array first so entries can be removed from the map inside the
			// loop. Example: if A and B are attached and only A was seen, B is removed and passed
			// to receiverRemoved.
			string[] uids = new string[attachedReceivers.size()];
			attachedReceivers.keySet().toArray(uids);
			int i = 0;
			while (i < uids.Length)
			{
				string uid = uids[i];
				if (!receiverUids.contains(uid))
				{
					Receiver receiver = (Receiver)attachedReceivers.remove(uid);
					if (receiverListener != null)
					{
						receiverListener.receiverRemoved(receiver);
					}
				}
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal virtual bool isReceiverSupported(int vid, int pid, HIDDeviceInfo hidDeviceInfo)
		{
			// Matches only when both the vendor ID and the product ID equal the given pair.
			return vid == hidDeviceInfo.getVendor_id() && pid == hidDeviceInfo.getProduct_id();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private string generateReceiverUid(HIDDeviceInfo d)
		{
			StringBuilder stringBuilder = new StringBuilder();
			stringBuilder.append(d.getPath()).append(d.getManufacturer_string());
			stringBuilder.append(d.getVendor_id()).append(d.getProduct_id());
			// Takes the SHA-256 hex digest, 64 characters, of path, manufacturer, vendor ID and
			// product ID appended in that order. The same device on the same path therefore gets
			// the same UID on every pass.
			return DigestUtils.sha256Hex(stringBuilder.ToString());
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private HidReceiver getValidChannelCheckReceiver()
		{
			// Returns the first HID receiver that supports channel checks, in HashMap iteration
			// order, or null when none does.
			HidReceiver result = null;
			Iterator enumerator = getAllReceivers().iterator();
			while (enumerator.hasNext())
			{
				Receiver receiver = (Receiver)enumerator.next();
				if (receiver is HidReceiver)
				{
					HidReceiver hidReceiver = (HidReceiver)receiver;
					if (hidReceiver.isValidChannelCheckReceiver())
					{
						result = (HidReceiver)receiver;
						break;
					}
				}
			}
			return result;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal AbstractReceiverManager(License license)
		{
			// Order matters: the collections exist before the first refresh, and the license is
			// validated before the native library loads. The first refresh then runs synchronously
			// before the timer starts.
			timer = new Timer();
			attachedReceivers = new HashMap();
			receiverUids = new ArrayList();
			LicenseUtil.validateLicense(license);
			ClassPathLibraryLoader.loadNativeHIDLibrary();
			try
			{
				hidManager = HIDManager.getInstance();
			}
			catch (IOException)
			{
				throw new RuntimeException(HID_MANAGER_ERROR);
			}
			refreshAttachedReceivers();
			// Later refreshes start 1250 ms after construction and repeat every 1250 ms.
			timer.schedule(new RefreshReceiversTask(this), EXECUTION_PERIOD, EXECUTION_PERIOD);
		}

		public virtual void setReceiverListener(ReceiverListener receiverListener)
		{
			this.receiverListener = receiverListener;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal virtual void close()
		{
			// The timer is cancelled first so no new refresh starts while receivers close. The HID
			// manager is released last.
			timer.cancel();
			Iterator enumerator = getAllReceivers().iterator();
			while (enumerator.hasNext())
			{
				HidReceiver hidReceiver = (HidReceiver)enumerator.next();
				hidReceiver.close();
			}
			hidManager.release();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal virtual bool isChannelInUse(int channel)
		{
			// Throws ChannelCheckNotSupportedException when no attached receiver supports channel
			// checks. isChannelInUseSupported lets callers test for this first.
			HidReceiver hidReceiver = getValidChannelCheckReceiver();
			if (hidReceiver == null)
			{
				throw new ChannelCheckNotSupportedException();
			}
			// A channel counts as used when the receiver reports it busy or when it is the
			// receiver's own channel.
			return hidReceiver.isChannelInUse(channel) || hidReceiver.getChannel() == channel;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal virtual bool isChannelInUseSupported()
		{
			return getValidChannelCheckReceiver() != null;
		}
	}
}
