/*
 * Turns raw HID packets into ReadMessage objects and hands them to the base class's
 * offerReadMessage. createReadMessage picks a packet that has a 2 byte after index 0 and pads it
 * to a minimum length. It then joins continuation packets from getNextRawMessage, either until a
 * length declared in the packet is reached or until a packet ends in 3. offerReadMessage either
 * wraps the joined bytes as one ReadMessage or passes multi-part types to handleMultipleMessages.
 * That method keeps deviceMap, one partial ReadMessage per device id, across calls, so each
 * device's parts must arrive with the start part first and the final part last.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using global::System.Runtime.CompilerServices;
	using global::IKVM.Attributes;
	using global::IKVM.Runtime;
	using global::java.io;
	using global::java.lang;
	using global::java.util;
	using global::java.util.concurrent;
	using global::org.apache.commons.codec.binary;
	using global::org.apache.commons.lang;
	using global::org.slf4j;

	internal class CreateReadMessage02 : global::com.garbeno.responsecardsdk.@internal.CreateReadMessage
	{
		
		[Modifiers(Modifiers.Private | Modifiers.Static | Modifiers.Final)]
		private static global::org.slf4j.Logger LOGGER;
		
		/// <summary>
		/// Holds partial multi-part messages keyed by the device id in bytes 4 to 9. An entry lives
		/// from a start packet until a final packet or until the next start packet for the same
		/// device.
		/// </summary>
		[Signature("Ljava/util/Map<Ljava/lang/String;Lcom/garbeno/responsecardsdk/internal/ReadMessage;>;")]
		private global::java.util.Map deviceMap;
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		[SpecialName]
		public static new void initializeClass()
		{
		}
		
		/// <summary>
		/// Byte 0 is treated as total length minus one. When data is shorter than minLength, one
		/// more raw packet is appended without its own byte 0, and byte 0 is rewritten. For
		/// example, 2 bytes plus a 5-byte packet give 6 bytes with byte 0 = 5. On an IOException,
		/// the array held at that point is returned.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[] {
			66, 133, 102, 103, 104, 108, 104, 250, 
			70, 226, 61, 129, 177
		})]
		private byte[] initializeByteArray(byte[] data, int minLength)
		{
			
			try
			{
				if (data.Length < minLength)
				{
					ByteArrayOutputStream buffer = new ByteArrayOutputStream();
					buffer.write(data);
					data = getNextRawMessage();
					buffer.write(data, 1, data.Length - 1);
					data = buffer.toByteArray();
					data[0] = (byte)(data.Length - 1);
				}
			}
			catch (IOException exception)
			{
				LOGGER.error(exception.getMessage(), exception);
			}
			return data;
		}
		
		/// <summary>
		/// Joins packets until the length declared in byte 3 is covered. Each packet's byte 0 is
		/// subtracted from the remaining count, and the first packet whose byte 0 reaches the
		/// remainder is the last one appended. For example, byte 3 = 100 and a first packet of 60
		/// leave 40, so a next packet with byte 0 = 50 is appended and ends the loop.
		/// </summary>
		[LineNumberTable(new byte[] {
			30, 138, 132, 137, 102, 103, 98, 201, 
			255, 4, 69, 226, 61, 130, 147, 102, 
			104, 135, 108, 104, 104, 191, 30
		})]
		[MethodImpl(MethodImplOptions.NoInlining)]
		private byte[] createEssayReadMessageBytes(byte[] data)
		{
			// At least 4 bytes are needed before byte 3 can be read.
			data = initializeByteArray(data, 4);
			int remaining = (sbyte)data[3];
			if ((sbyte)data[0] < remaining)
			{
				ByteArrayOutputStream buffer = new ByteArrayOutputStream();
				// Placeholder for the length byte, which is overwritten once every payload has
				// been appended.
				buffer.write(0);
				int offset = 1;
				while ((sbyte)data[0] < remaining)
				{
					try
					{
						buffer.write(data, offset, data.Length - 1);
					}
					catch (global::System.Exception exception)
					{
						Exception mapped = ByteCodeHelper.MapException<Exception>(exception, ByteCodeHelper.MapFlags.None);
						if (mapped == null)
						{
							// Only non-Java exceptions propagate. Java ones are logged, and the
							// loop goes on with the next packet.
							throw;
						}
						LOGGER.error(mapped.getMessage(), mapped);
					}
					remaining -= (sbyte)data[0];
					data = getNextRawMessage();
					offset = 1;
				}
				buffer.write(data, offset, data.Length - 1);
				data = buffer.toByteArray();
				// Byte 0 again becomes total length minus one, so the joined message keeps the
				// same prefix form as a single packet.
				data[0] = (byte)(data.Length - 1);
				// The regex splits the hex string after every two characters, so each byte shows
				// as one array element.
				LOGGER.debug(new StringBuilder().append("MM02 --> ").append(Arrays.toString((object[])global::java.lang.String.instancehelper_split(global::java.lang.String.instancehelper_toUpperCase(Hex.encodeHexString(data)), "(?<=\\G..)"))).toString());
			}
			return data;
		}
		
		/// <summary>
		/// Joins packets the same way as createEssayReadMessageBytes, but stops at the first packet
		/// that isEndMessage accepts. A packet that already ends that way is returned unchanged.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[] {
			159, 190, 136, 134, 102, 103, 98, 198, 
			255, 4, 69, 226, 61, 130, 147, 104, 
			104, 135, 108, 104, 104, 191, 30
		})]
		private byte[] createReadMessageBytes(byte[] data)
		{
			bool ended = isEndMessage(data);
			if (!ended)
			{
				ByteArrayOutputStream buffer = new ByteArrayOutputStream();
				buffer.write(0);
				int offset = 1;
				while (!ended)
				{
					try
					{
						buffer.write(data, offset, data.Length - 1);
					}
					catch (global::System.Exception exception)
					{
						Exception mapped = ByteCodeHelper.MapException<Exception>(exception, ByteCodeHelper.MapFlags.None);
						if (mapped == null)
						{
							throw;
						}
						LOGGER.error(mapped.getMessage(), mapped);
					}
					data = getNextRawMessage();
					ended = isEndMessage(data);
					offset = 1;
				}
				buffer.write(data, offset, data.Length - 1);
				data = buffer.toByteArray();
				data[0] = (byte)(data.Length - 1);
				LOGGER.debug(new StringBuilder().append("MM02 --> ").append(Arrays.toString((object[])global::java.lang.String.instancehelper_split(global::java.lang.String.instancehelper_toUpperCase(Hex.encodeHexString(data)), "(?<=\\G..)"))).toString());
			}
			return data;
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[] {
			87, 142, 152, 137, 201, 145
		})]
		protected internal override void offerReadMessage(byte[] data)
		{
			// Packets of 2 bytes or fewer are never tested as multi-part, because isMultiMessage
			// reads index 2.
			if (data.Length <= 2 || !isMultiMessage(data))
			{
				offerReadMessage(getReadMessage(new byte[][] { data }));
			}
			else if (isMultiMessage(data))
			{
				handleMultipleMessages(data);
			}
			else
			{
				LOGGER.info("UNKNOWN MESSAGE!!");
			}
		}
		
		/// <summary>
		/// Byte 0 is the index of the last byte, so this checks whether the final payload byte is
		/// 3.
		/// </summary>
		[LineNumberTable(216)]
		protected internal virtual bool isEndMessage(byte[] data)
		{
			return (sbyte)data[(sbyte)data[0]] == 3;
		}
		
		/// <summary>
		/// A type byte at index 2 of -122, 118 or -128 always counts as multi-part. A type byte of
		/// -126 counts only when bytes 10 and 11 mark a start part, a final part or an id part.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(221)]
		protected internal virtual bool isMultiMessage(byte[] data)
		{
			int result;
			if (((sbyte)data[2] != -122 && (sbyte)data[2] != 118 && ((sbyte)data[2] != -126 || (!isStartMessage(data) && !isFinalMessage(data) && !isMultiMessageIdMessage(data)))) && (sbyte)data[2] != -128)
			{
				result = 0;
			}
			else
			{
				result = 1;
			}
			return result != 0;
		}
		
		/// <summary>
		/// A start packet drops any unfinished message for the same device and opens a new one.
		/// Later parts are added until a final packet arrives, and then the whole message is
		/// removed from the map and offered. A non-start part with nothing pending is offered alone
		/// as a single message.
		/// </summary>
		[LineNumberTable(new byte[] {
			105, 104, 114, 136, 134, 109, 162, 134, 
			131, 102, 174, 136, 137, 114, 233, 69, 
			255, 14, 70, 226, 61, 130, 147
		})]
		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal virtual void handleMultipleMessages(byte[] data)
		{
			
			try
			{
				string deviceId = parseDeviceId(data);
				ReadMessage message = (ReadMessage)deviceMap.get(deviceId);
				bool start = isStartMessage(data);
				if (message != null && start)
				{
					deviceMap.remove(deviceId);
					message = null;
				}
				if (message != null || start)
				{
					if (message == null)
					{
						message = new ReadMessage();
						deviceMap.put(deviceId, message);
					}
					message.addMessage(data, true);
					if (isFinalMessage(data))
					{
						// Removing the entry before offering leaves the device with no pending
						// message, so its next part must again be a start.
						message = (ReadMessage)deviceMap.remove(deviceId);
						offerReadMessage(message);
					}
				}
				else
				{
					offerReadMessage(getReadMessage(new byte[][] { data }));
				}
			}
			catch (global::System.Exception exception)
			{
				Exception mapped = ByteCodeHelper.MapException<Exception>(exception, ByteCodeHelper.MapFlags.None);
				if (mapped == null)
				{
					throw;
				}
				LOGGER.error(mapped.getMessage(), mapped);
			}
		}
		
		/// <summary>
		/// Takes the six bytes at indexes 4 to 9 and decodes them with the platform default
		/// charset.
		/// </summary>
		[LineNumberTable(194)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal virtual string parseDeviceId(byte[] data)
		{
			return global::java.lang.String.newhelper(Arrays.copyOfRange(data, 4, 10));
		}
		
		/// <summary>
		/// Reads bytes 10 and 11, so the packet needs at least 12 bytes. Both bytes being zero
		/// marks the first part.
		/// </summary>
		[LineNumberTable(199)]
		protected internal virtual bool isStartMessage(byte[] data)
		{
			int result;
			if ((sbyte)data[10] == 0 && (sbyte)data[11] == 0)
			{
				result = 1;
			}
			else
			{
				result = 0;
			}
			return result != 0;
		}
		
		/// <summary>
		/// Both bytes 10 and 11 equal to 0xFF (-1 as sbyte) mark the last part.
		/// </summary>
		[LineNumberTable(205)]
		protected internal virtual bool isFinalMessage(byte[] data)
		{
			int result;
			if ((sbyte)data[10] == -1 && (sbyte)data[11] == -1)
			{
				result = 1;
			}
			else
			{
				result = 0;
			}
			return result != 0;
		}
		
		/// <summary>
		/// Byte 10 is compared unsigned here, unlike the other checks, so values 0 to 31 match
		/// while 0x80 (128) does not.
		/// </summary>
		[LineNumberTable(211)]
		protected internal virtual bool isMultiMessageIdMessage(byte[] data)
		{
			return data[10] < 32;
		}
		
		/// <summary>
		/// Each instance gets its own empty deviceMap, so partial messages are not shared between
		/// instances.
		/// </summary>
		[LineNumberTable(new byte[] {
			159, 163, 235, 60, 235, 69
		})]
		[MethodImpl(MethodImplOptions.NoInlining)]
		[Signature("(Ljava/util/concurrent/BlockingQueue<[B>;Ljava/util/concurrent/BlockingQueue<Lcom/tur" +
			"ningtech/responsecardsdk/internal/ReadMessage;>;Lcom/garbeno/responsecardsdk" +
			"/internal/HidReceiver;)V")]
		internal CreateReadMessage02(BlockingQueue rawMessageQueue, BlockingQueue readMessageQueue, HidReceiver receiver)
			: base(rawMessageQueue, readMessageQueue, receiver)
		{
			deviceMap = new HashMap();
		}
		
		/// <summary>
		/// Packets with no 2 byte after index 0 are dropped without being offered. Other packets
		/// are padded to at least 3 bytes so the type byte at index 2 can be read. Types -122, 118
		/// and -126 use the length in byte 3, and every other type waits for an end byte.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[] {
			159, 169, 137, 132, 138, 149, 203, 169, 
			137
		})]
		protected internal override void createReadMessage(byte[] data)
		{
			int startIndex = ArrayUtils.indexOf(data, (byte)2, 1);
			if (startIndex != -1)
			{
				data = initializeByteArray(data, 3);
				if ((sbyte)data[2] == -122 || (sbyte)data[2] == 118 || (sbyte)data[2] == -126)
				{
					data = createEssayReadMessageBytes(data);
				}
				else
				{
					data = createReadMessageBytes(data);
				}
				offerReadMessage(data);
			}
		}
		
		/// <summary>
		/// The base class is initialized before the logger is created.
		/// </summary>
		[LineNumberTable(16)]
		static CreateReadMessage02()
		{
			CreateReadMessage.initializeClass();
			LOGGER = LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<com.garbeno.responsecardsdk.@internal.CreateReadMessage02>.Value);
		}
	}
}
