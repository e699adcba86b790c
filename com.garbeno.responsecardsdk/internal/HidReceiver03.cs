/*
 * Adapts HidReceiver02 to the RRRF-03 receiver. It replaces the lock, device-ID, unlock and
 * firmware-version messages and the read classes, and inherits every other command. Unlocking
 * depends on state: setSeed must store a seed of at least 4 bytes before getUnlockMessage is
 * called. The unlock data is 12 raw bytes appended after the header, with no hex encoding and no
 * closing 3. The channel check is allowed only when the firmware version is at least 0.3.3.
 */
using System;

namespace com.garbeno.responsecardsdk.@internal
{
	
	/// <summary>Receiver implementation for the RRRF-03 model </summary>
		internal class HidReceiver03:HidReceiver02
		{
			public HidReceiver03(com.codeminders.hidapi.HIDDevice hidDevice):base(hidDevice)
			{
			}
			
			internal const int VID = 10136;
			
			internal const int PID = 2;
			
			private static readonly org.slf4j.Logger LOGGER;
			
			private const string MODEL = "RRRF-03";
			
			private const string CHANNEL_CHECK_SUPPORTED_VERSION = "0.3.3";
			
			private static readonly byte[] MESSAGE_LOCK;
			
			private static readonly byte[] MESSAGE_GET_DEVICE_ID;
			
			private static readonly byte[] MESSAGE_UNLOCK;
			
			private static readonly byte[] MESSAGE_GET_VERSION;
			
			private static readonly byte[] SECRET_KEY_1;
			private static readonly byte[] SECRET_KEY_2;
			
			/// <summary>
			/// Set only by setSeed and read by getUnlockData; it stays null until setSeed is
			/// called.
			/// </summary>
			private byte[] seed;
			
			/// <summary>
			/// Returns 12 raw bytes: masked random group A, the masked ID, and masked random group
			/// B. setSeed must be called first with at least 4 bytes, otherwise seed is null and
			/// the call fails. deviceId needs at least 4 bytes.
			/// </summary>
			private byte[] getUnlockData(byte[] deviceId)
			{
				byte[] unlockData = new byte[12];
				java.util.Random random = new java.util.Random();
				// Each pass draws both random bytes and computes the ID byte before masking them,
				// so the ID step sees the unmasked values.
				for (int i = 0; i < 4; i++)
				{
					unlockData[i] = (byte) unchecked((sbyte) random.nextInt());
					unlockData[i + 8] = (byte) unchecked((sbyte) random.nextInt());
					// ID byte XOR group A, plus group B, wrapping modulo 256; e.g. 0x10 XOR 0x01 =
					// 0x11, plus 0xF0 gives 0x01.
					unlockData[i + 4] = (byte) ((unchecked((sbyte) deviceId[i]) ^ unchecked((sbyte) unlockData[i])) + unchecked((sbyte) unlockData[i + 8]));
					// Masking A and B with the seed comes after the ID step. Doing it earlier
					// would change the ID byte.
					unlockData[i] = (byte) (unchecked((sbyte) unlockData[i]) ^ unchecked((sbyte) seed[i]) ^ unchecked((sbyte) SECRET_KEY_1[i]));
					unlockData[i + 8] = (byte) (unchecked((sbyte) unlockData[i + 8]) ^ unchecked((sbyte) seed[i]) ^ unchecked((sbyte) SECRET_KEY_2[i]));
				}
				return unlockData;
			}
			
			public override string getModel()
			{
				return MODEL;
			}
			
			protected internal override byte[] getDeviceIdMessage()
			{
				return MESSAGE_GET_DEVICE_ID;
			}
			
			protected internal override CreateReadMessage getCreateReadMessage()
			{
				return new CreateReadMessage03(rawQueue, readQueue, this);
			}
			
			protected internal override ReadMessageParser getReadMessageParser()
			{
				return new ReadMessageParser03(this, readQueue);
			}
			
			internal override void  setSeed(byte[] seed)
			{
				// Stored for the next getUnlockMessage; each call replaces the previous seed.
				this.seed = seed;
			}
			
			protected internal override byte[] getLockMessage()
			{
				return MESSAGE_LOCK;
			}
			
			/// <summary>
			/// Result is the 5-byte header plus 12 unlock bytes, 17 in all; header byte 1 is 15.
			/// </summary>
			protected internal override byte[] getUnlockMessage(byte[] deviceId)
			{
				byte[] result;
				try
				{
					java.io.ByteArrayOutputStream ros = new java.io.ByteArrayOutputStream();
					ros.write(MESSAGE_UNLOCK);
					ros.write(getUnlockData(deviceId));
					result = ros.toByteArray();
				}
				catch (java.io.IOException e)
				{
					string message = new java.lang.StringBuilder().append("Unable to unlock receiver. ID: ").append(getId()).toString();
					LOGGER.error(message, e);
					throw new java.lang.RuntimeException(message);
				}
				return result;
			}
			
			protected internal override byte[] getFirmwareVersionMessage()
			{
				return MESSAGE_GET_VERSION;
			}
			
			/// <summary>
			/// Marks this receiver as not the 02 model, although the class derives from
			/// HidReceiver02.
			/// </summary>
			protected internal override bool is02Receiver()
			{
				return false;
			}
			
			internal override bool isValidChannelCheckReceiver()
			{
				// The versions are compared part by part as numbers, so "0.4.0" and "0.10.0" pass.
				return compareFirmwareVersions(getFirmwareVersion(), CHANNEL_CHECK_SUPPORTED_VERSION) >= 0;
			}
			
			/// <summary>
			/// Only these four messages are redefined. Every other command comes from the
			/// HidReceiver02 arrays and builders.
			/// </summary>
			static HidReceiver03()
			{
				LOGGER = org.slf4j.LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<HidReceiver03>.Value);
				MESSAGE_LOCK = new byte[]{ unchecked((byte) 0), unchecked((byte) 5), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 6)};
				MESSAGE_GET_DEVICE_ID = new byte[]{ unchecked((byte) 0), unchecked((byte) 5), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 2)};
				MESSAGE_UNLOCK = new byte[]{ unchecked((byte) 0), unchecked((byte) 15), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 7)};
				MESSAGE_GET_VERSION = new byte[]{ unchecked((byte) 0), unchecked((byte) 5), unchecked((byte) 4), unchecked((byte) 0), unchecked((byte) 4)};
				// key placeholders
				SECRET_KEY_1 = new byte[]{ unchecked((byte) 0), unchecked((byte) 0), unchecked((byte) 0), unchecked((byte) 0)};
				SECRET_KEY_2 = new byte[]{ unchecked((byte) 0), unchecked((byte) 0), unchecked((byte) 0), unchecked((byte) 0)};
			}
		}
}
