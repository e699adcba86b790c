/*
 * Splits one raw packet that carries several frames into separate byte arrays and passes each one
 * straight to the inherited offerReadMessage. This skips the joining of continuation packets done
 * by the parent's createReadMessage. Packets that hold a single frame go to offerReadMessage
 * unchanged.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using global::System.Runtime.CompilerServices;
	using global::IKVM.Attributes;
	using global::java.io;
	using global::java.lang;
	using global::java.util;
	using global::java.util.concurrent;
	using global::org.apache.commons.codec.binary;
	using global::org.apache.commons.lang;
	using global::org.slf4j;

	internal class CreateReadMessage03 : global::com.garbeno.responsecardsdk.@internal.CreateReadMessage02
	{
		
		[Modifiers(Modifiers.Private | Modifiers.Static | Modifiers.Final)]
		private static global::org.slf4j.Logger LOGGER;
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		[SpecialName]
		public static new void initializeClass()
		{
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		[Signature("(Ljava/util/concurrent/BlockingQueue<[B>;Ljava/util/concurrent/BlockingQueue<Lcom/tur" +
			"ningtech/responsecardsdk/internal/ReadMessage;>;Lcom/garbeno/responsecardsdk" +
			"/internal/HidReceiver;)V")]
		[LineNumberTable(new byte[] {
			159, 160, 107
		})]
		internal CreateReadMessage03(BlockingQueue rawMessageQueue, BlockingQueue readMessageQueue, HidReceiver receiver)
			: base(rawMessageQueue, readMessageQueue, receiver)
		{
		}
		
		/// <summary>
		/// Splitting applies when byte 1 is not 4, the packet has more than 3 bytes, and byte 0
		/// exceeds byte 3, the end of the first frame. Each frame is emitted as its length byte
		/// followed by that many bytes from its start. For example, with byte 0 = 18, the first 2
		/// at index 1 and byte 3 = 9, the first frame is bytes 1 to 9. Then offset 10, a length of
		/// 9 from byte 12 and end 18 give bytes 10 to 18, and end 27 stops the loop.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[] {
			159, 166, 156, 102, 105, 100, 134, 137, 
			103, 105, 127, 35, 108, 102, 100, 134, 
			134, 137, 162, 137
		})]
		protected internal override void createReadMessage(byte[] data)
		{
			if ((sbyte)data[1] != 4 && data.Length > 3 && (sbyte)data[0] > (sbyte)data[3])
			{
				ByteArrayOutputStream buffer = new ByteArrayOutputStream();
				int offset = ArrayUtils.indexOf(data, (byte)2, 1);
				int end = (sbyte)data[3];
				int length = (sbyte)data[offset + 2];
				while ((sbyte)data[0] >= end)
				{
					buffer.write(length);
					buffer.write(data, offset, length);
					LOGGER.debug(new StringBuilder().append("MM03 --> ").append(Arrays.toString((object[])global::java.lang.String.instancehelper_split(global::java.lang.String.instancehelper_toUpperCase(Hex.encodeHexString(buffer.toByteArray())), "(?<=\\G..)"))).toString());
					offerReadMessage(buffer.toByteArray());
					// The buffer is reset so the next frame starts empty.
					buffer.reset();
					offset = end + 1;
					// The next length is read only while offset lies before byte 0. Otherwise the
					// previous length is added to end, as in the example above.
					if (offset < (sbyte)data[0])
					{
						length = (sbyte)data[offset + 2];
					}
					end += length;
				}
			}
			else
			{
				offerReadMessage(data);
			}
		}
		
		[LineNumberTable(14)]
		static CreateReadMessage03()
		{
			// The parent class is initialized first, as the parent does with its own base.
			CreateReadMessage02.initializeClass();
			LOGGER = LoggerFactory.getLogger(ikvm.@internal.ClassLiteral<com.garbeno.responsecardsdk.@internal.CreateReadMessage03>.Value);
		}
	}
}
