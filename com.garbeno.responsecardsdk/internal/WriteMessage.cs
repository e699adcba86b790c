/*
 * Wraps an outgoing byte message with the time it was created. toString can then log the bytes
 * together with how long the message waited before being written.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	internal sealed class WriteMessage : global::java.lang.Object
	{
		
		private byte[] message;
		
		private long createdTime;
		
		public WriteMessage(byte[] message)
		{
			this.message = message;
			createdTime = global::java.lang.System.currentTimeMillis();
		}
		
		public override string toString()
		{
			var builder = new global::java.lang.StringBuilder();
			builder.append("OUT --> ");
			// Encodes the bytes as uppercase hex and splits them into two-character groups with
			// the \G lookbehind. For example, bytes 0x0a and 0xff print as "[0A, FF]".
			builder.append(global::java.util.Arrays.toString((object[])global::java.lang.String.instancehelper_split(global::java.lang.String.instancehelper_toUpperCase(global::org.apache.commons.codec.binary.Hex.encodeHexString(message)), "(?<=\\G..)")));
			builder.append(" -- On Queue ");
			builder.append(global::java.lang.System.currentTimeMillis() - createdTime).append("ms");
			return builder.ToString();
		}
		
		public byte[] getMessage()
		{
			return message;
		}
	}
}
