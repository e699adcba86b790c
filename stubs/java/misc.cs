// Stand-in for the rest of the Java libraries the SDK was converted with: java.security,
// java.text, IKVM's attributes and runtime helpers, slf4j (logging to the console),
// commons-codec, commons-lang and jackson's annotations. Each member hands on to .NET.
using System;

namespace java.security
{
	[Serializable]
	public class NoSuchAlgorithmException : java.lang.Exception
	{
		public NoSuchAlgorithmException(string message) : base(message) { }
	}

	public class MessageDigest : java.lang.Object
	{
		private readonly System.Security.Cryptography.HashAlgorithm algorithm;
		private readonly System.IO.MemoryStream input = new System.IO.MemoryStream();
		private MessageDigest(System.Security.Cryptography.HashAlgorithm algorithm) { this.algorithm = algorithm; }

		public static MessageDigest getInstance(string name)
		{
			// Only the exact name SHA-256 is found; Java also offers other digests and matches
			// algorithm names ignoring case.
			if (name != "SHA-256") throw new NoSuchAlgorithmException(name + " MessageDigest not available");
			return new MessageDigest(System.Security.Cryptography.SHA256.Create());
		}

		public void reset() { input.SetLength(0); }
		public void update(byte[] bytes) { input.Write(bytes, 0, bytes.Length); }

		/// <summary>Hashes everything updated so far plus these bytes, then resets.</summary>
		public byte[] digest(byte[] bytes)
		{
			update(bytes);
			byte[] hash = algorithm.ComputeHash(input.ToArray());
			reset();
			return hash;
		}
	}
}

namespace java.text
{
	[Serializable]
	public class ParseException : java.lang.Exception
	{
		public ParseException(string message) : base(message) { }
	}

	/// <summary>Parses local dates in the pattern given (Java letters yyyy, MM, dd as in .NET).</summary>
	public class SimpleDateFormat : java.lang.Object
	{
		private readonly string pattern;
		public SimpleDateFormat(string pattern) { this.pattern = pattern; }

		public java.util.Date parse(string text)
		{
			DateTime date;
			// Parsing is strict and must use the whole text: 2021-02-30 fails here, where Java's
			// lenient default rolls it to 2021-03-02, and Java also ignores trailing text; pattern
			// letters that differ between Java and .NET, such as a or S, take their .NET meaning.
			if (text == null || !DateTime.TryParseExact(text, pattern, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeLocal, out date))
				throw new ParseException("Unparseable date: \"" + text + "\"");
			return new java.util.Date(date);
		}
	}
}

namespace IKVM.Attributes
{
	[Flags]
	public enum Modifiers : ushort
	{
		Public = 0x0001, Private = 0x0002, Protected = 0x0004, Static = 0x0008, Final = 0x0010, Super = 0x0020,
		Synchronized = 0x0020, Volatile = 0x0040, Transient = 0x0080, Interface = 0x0200, Abstract = 0x0400,
		Synthetic = 0x1000, Annotation = 0x2000, Enum = 0x4000
	}

	// Metadata the Java compiler kept; nothing reads it.
	[AttributeUsage(AttributeTargets.All)] public sealed class ModifiersAttribute : Attribute { public ModifiersAttribute(Modifiers modifiers) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class LineNumberTableAttribute : Attribute { public LineNumberTableAttribute(byte[] table) { } public LineNumberTableAttribute(ushort line) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class SignatureAttribute : Attribute { public SignatureAttribute(string signature) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class SourceFileAttribute : Attribute { public SourceFileAttribute(string file) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class ImplementsAttribute : Attribute { public ImplementsAttribute(string[] interfaces) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class ThrowsAttribute : Attribute { public ThrowsAttribute(string[] classes) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class HideFromJavaAttribute : Attribute { }
	[AttributeUsage(AttributeTargets.All)] public sealed class InnerClassAttribute : Attribute { public InnerClassAttribute(string name, Modifiers modifiers) { } }
	[AttributeUsage(AttributeTargets.All)] public sealed class EnclosingMethodAttribute : Attribute { public EnclosingMethodAttribute(string className, string method, string signature) { } }
}

namespace IKVM.Runtime
{
	public static class ByteCodeHelper
	{
		public enum MapFlags { None, Unused, NoRemapping }

		/// <summary>
		/// The Java exception a .NET exception stands for, or null when it is not a T: a .NET
		/// interrupt becomes InterruptedException, fatal runtime failures an Error, any other
		/// .NET exception a RuntimeException.
		/// </summary>
		public static T MapException<T>(System.Exception x, MapFlags flags) where T : System.Exception
		{
			System.Exception mapped = x;
			if (x is System.Threading.ThreadInterruptedException) mapped = new java.lang.InterruptedException();
			else if (x is OutOfMemoryException || x is StackOverflowException || x is System.Threading.ThreadAbortException) mapped = new java.lang.Error(x.Message, x);
			else if (!(x is java.lang.Throwable)) mapped = new java.lang.RuntimeException(x.Message, x);
			return mapped as T;
		}
	}
}

namespace ikvm.@internal
{
	/// <summary>The class literal T.class: one java.lang.Class per type.</summary>
	public static class ClassLiteral<T>
	{
		public static readonly java.lang.Class Value = java.lang.Class.of(typeof(T));
	}
}

namespace org.slf4j
{
	public interface Logger
	{
		void debug(string message);
		void debug(string message, System.Exception e);
		void info(string message);
		void info(string message, System.Exception e);
		void error(string message);
		void error(string message, System.Exception e);
	}

	/// <summary>Loggers writing to standard error like slf4j's simple binding: INFO and up, DEBUG too when SLF4J_DEBUG is set.</summary>
	public static class LoggerFactory
	{
		public static Logger getLogger(java.lang.Class c) { return new ConsoleLogger(c.getName()); }
		public static Logger getLogger(Type type) { return new ConsoleLogger(type.FullName); }

		private sealed class ConsoleLogger : Logger
		{
			private static readonly bool debugEnabled = Environment.GetEnvironmentVariable("SLF4J_DEBUG") != null;
			private readonly string name;
			internal ConsoleLogger(string name) { this.name = name; }

			private void log(string level, string message, System.Exception e)
			{
				Console.Error.WriteLine("[" + System.Threading.Thread.CurrentThread.ManagedThreadId + "] " + level + " " + name + " - " + message + (e == null ? "" : Environment.NewLine + e));
			}

			public void debug(string message) { if (debugEnabled) log("DEBUG", message, null); }
			public void debug(string message, System.Exception e) { if (debugEnabled) log("DEBUG", message, e); }
			public void info(string message) { log("INFO", message, null); }
			public void info(string message, System.Exception e) { log("INFO", message, e); }
			public void error(string message) { log("ERROR", message, null); }
			public void error(string message, System.Exception e) { log("ERROR", message, e); }
		}
	}
}

namespace org.apache.commons.codec
{
	[Serializable]
	public class DecoderException : java.lang.Exception
	{
		public DecoderException(string message) : base(message) { }
	}

	public static class Charsets
	{
		/// <summary>
		/// When decoding, .NET's ASCII encoding turns bytes above 127 into '?', where Java's
		/// US-ASCII decoding gives U+FFFD.
		/// </summary>
		public static readonly java.nio.charset.Charset US_ASCII = java.nio.charset.Charset.forName("us-ascii");
	}
}

namespace org.apache.commons.codec.binary
{
	public static class Hex
	{
		public static string encodeHexString(byte[] data)
		{
			return BitConverter.ToString(data).Replace("-", "").ToLowerInvariant();
		}

		public static byte[] decodeHex(char[] data)
		{
			if (data.Length % 2 != 0) throw new DecoderException("Odd number of characters.");
			byte[] bytes = new byte[data.Length / 2];
			for (int i = 0; i < bytes.Length; i++)
			{
				int high = Uri.IsHexDigit(data[2 * i]) ? Uri.FromHex(data[2 * i]) : -1;
				int low = Uri.IsHexDigit(data[2 * i + 1]) ? Uri.FromHex(data[2 * i + 1]) : -1;
				// The message leaves out the offending character, which commons-codec puts before
				// the index.
				if (high < 0 || low < 0) throw new DecoderException("Illegal hexadecimal character at index " + (high < 0 ? 2 * i : 2 * i + 1));
				bytes[i] = (byte)(high << 4 | low);
			}
			return bytes;
		}
	}
}

namespace org.apache.commons.codec.digest
{
	public static class DigestUtils
	{
		public static string sha256Hex(string data)
		{
			using (var sha = System.Security.Cryptography.SHA256.Create())
				return binary.Hex.encodeHexString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(data)));
		}
	}
}

namespace org.apache.commons.lang
{
	public static class ArrayUtils
	{
		public static int indexOf(byte[] array, byte value, int start)
		{
			if (array == null) return -1;
			return Array.IndexOf(array, value, Math.Max(start, 0) > array.Length ? array.Length : Math.Max(start, 0));
		}

		/// <summary>Clamps the range to the array, an empty array when it is empty or backwards.</summary>
		public static byte[] subarray(byte[] array, int start, int end)
		{
			if (array == null) return null;
			start = Math.Max(start, 0);
			end = Math.Min(end, array.Length);
			byte[] result = new byte[Math.Max(end - start, 0)];
			Array.Copy(array, start, result, 0, result.Length);
			return result;
		}

		public static void reverse(byte[] array)
		{
			if (array != null) Array.Reverse(array);
		}
	}

	public static class StringUtils
	{
		public static string leftPad(string s, int size, char pad) { return s == null ? null : s.PadLeft(size, pad); }
		public static string rightPad(string s, int size, char pad) { return s == null ? null : s.PadRight(size, pad); }
	}
}

namespace com.fasterxml.jackson.annotation
{
	/// <summary>Jackson's type-info annotation; kept as metadata, nothing serializes.</summary>
	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface)]
	public sealed class JsonTypeInfo : Attribute
	{
		public enum Id { NONE, CLASS, MINIMAL_CLASS, NAME, CUSTOM }
		public enum As { PROPERTY, WRAPPER_OBJECT, WRAPPER_ARRAY, EXTERNAL_PROPERTY, EXISTING_PROPERTY }
		public Id use;
		public As include;
		public string property;
	}
}
