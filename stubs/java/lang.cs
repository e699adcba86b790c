// Stand-in for the Java class library (java.lang) that the SDK was converted against: only the
// members the SDK and pollerLink call, each handing on to .NET.
using global::System.Collections.Generic;
using global::System.Text;
using global::System.Threading;

namespace java.lang
{
	public class Object
	{
		public virtual string toString() { return GetType().FullName + "@" + GetHashCode().ToString("x"); }
		public override string ToString() { return toString(); }
	}

	/// <summary>A Java class literal: one object per .NET type (see ikvm.internal.ClassLiteral).</summary>
	public sealed class Class : Object
	{
		private static readonly Dictionary<global::System.Type, Class> classes = new Dictionary<global::System.Type, Class>();
		private readonly global::System.Type type;
		private Class(global::System.Type type) { this.type = type; }

		public static Class of(global::System.Type type)
		{
			lock (classes)
			{
				Class c;
				if (!classes.TryGetValue(type, out c)) classes[type] = c = new Class(type);
				return c;
			}
		}

		public global::System.Type getType() { return type; }
		public string getName() { return type.FullName; }
	}

	public interface Runnable
	{
		void run();
	}

	[global::System.Serializable]
	public abstract class Enum : Object
	{
		private readonly string enumName;
		private readonly int enumOrdinal;

		protected Enum(string name, int ordinal)
		{
			enumName = name;
			enumOrdinal = ordinal;
		}

		public string name() { return enumName; }
		public int ordinal() { return enumOrdinal; }
		public override string toString() { return enumName; }

		/// <summary>Finds the constant by name among the type's values().</summary>
		public static Enum valueOf(Class enumClass, string name)
		{
			global::System.Reflection.MethodInfo values = enumClass.getType().GetMethod("values", global::System.Type.EmptyTypes);
			foreach (Enum e in (global::System.Array)values.Invoke(null, null))
			{
				if (e.name() == name) return e;
			}
			throw new IllegalArgumentException("No enum constant " + enumClass.getName() + "." + name);
		}
	}

	[global::System.Serializable]
	public class Throwable : global::System.Exception
	{
		private readonly string message;
		public Throwable() { }
		public Throwable(string message) : base(message) { this.message = message; }
		public Throwable(string message, global::System.Exception cause) : base(message, cause) { this.message = message; }
		public Throwable(global::System.Exception cause) : base(cause == null ? null : cause.ToString(), cause) { message = cause == null ? null : cause.ToString(); }
		protected Throwable(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

		public virtual string getMessage() { return message; }

		public static string instancehelper_getMessage(global::System.Exception e)
		{
			Throwable t = e as Throwable;
			return t != null ? t.getMessage() : e.Message;
		}

		public override string ToString() { return GetType().FullName + (message == null ? "" : ": " + message); }
	}

	[global::System.Serializable]
	public class Exception : Throwable
	{
		public Exception() { }
		public Exception(string message) : base(message) { }
		public Exception(string message, global::System.Exception cause) : base(message, cause) { }
		protected Exception(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
	}

	[global::System.Serializable]
	public class RuntimeException : Exception
	{
		public RuntimeException() { }
		public RuntimeException(string message) : base(message) { }
		public RuntimeException(string message, global::System.Exception cause) : base(message, cause) { }
		protected RuntimeException(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
	}

	[global::System.Serializable]
	public class IllegalArgumentException : RuntimeException
	{
		public IllegalArgumentException(string message) : base(message) { }
	}

	[global::System.Serializable]
	public class InterruptedException : Exception
	{
		public InterruptedException() { }
	}

	[global::System.Serializable]
	public class Error : Throwable
	{
		public Error() { }
		public Error(string message, global::System.Exception cause) : base(message, cause) { }
	}

	[global::System.Serializable]
	public class NoSuchFieldError : Error
	{
	}

	public class Thread : Object, Runnable
	{
		private readonly Runnable target;

		public Thread() { }
		public Thread(Runnable target) { this.target = target; }

		public virtual void run()
		{
			if (target != null) target.run();
		}

		/// <summary>Runs run() on a new background thread; an exception ends the thread only, as in Java.</summary>
		public virtual void start()
		{
			// Each call starts another thread, so a second start() runs run() again where Java
			// throws IllegalThreadStateException; as a background thread it never keeps the
			// process alive, unlike a default Java thread.
			new global::System.Threading.Thread(() =>
			{
				try { run(); }
				catch (global::System.Exception e) { global::System.Console.Error.WriteLine("Exception in thread: " + e); }
			}) { IsBackground = true }.Start();
		}

		public static void sleep(long millis)
		{
			// A negative time is not rejected as in Java: -1 sleeps forever because .NET reads it
			// as infinite, and values past the int range wrap in the cast.
			try { global::System.Threading.Thread.Sleep((int)millis); }
			catch (ThreadInterruptedException) { throw new InterruptedException(); }
		}
	}

	/// <summary>The static helpers IKVM gives java.lang.String methods on .NET strings.</summary>
	public static class String
	{
		public static string newhelper(byte[] bytes) { return Encoding.UTF8.GetString(bytes); }
		public static string newhelper(byte[] bytes, java.nio.charset.Charset charset) { return charset.encoding().GetString(bytes); }
		public static byte[] instancehelper_getBytes(string s) { return Encoding.UTF8.GetBytes(s); }
		public static byte[] instancehelper_getBytes(string s, java.nio.charset.Charset charset) { return charset.encoding().GetBytes(s); }
		public static string instancehelper_toUpperCase(string s) { return s.ToUpperInvariant(); }
		public static int instancehelper_compareTo(string s, string other) { return string.CompareOrdinal(s, other); }
		public static string valueOf(int i) { return i.ToString(); }

		/// <summary>Java's trim: drops every character up to ' ' (NUL included) from both ends.</summary>
		public static string instancehelper_trim(string s)
		{
			int start = 0, end = s.Length;
			while (start < end && s[start] <= ' ') start++;
			while (end > start && s[end - 1] <= ' ') end--;
			return s.Substring(start, end - start);
		}

		/// <summary>Java's split: a regex split without the trailing empty strings.</summary>
		public static string[] instancehelper_split(string s, string regex)
		{
			// The regex syntax is .NET's, text captured by groups in the pattern is put into the
			// result, and a string of separators alone gives one empty string where Java gives an
			// empty array.
			List<string> parts = new List<string>(global::System.Text.RegularExpressions.Regex.Split(s, regex));
			while (parts.Count > 1 && parts[parts.Count - 1].Length == 0) parts.RemoveAt(parts.Count - 1);
			return parts.ToArray();
		}
	}

	public sealed class StringBuilder : Object
	{
		private readonly global::System.Text.StringBuilder builder = new global::System.Text.StringBuilder();
		public StringBuilder append(string s) { builder.Append(s ?? "null"); return this; }
		public StringBuilder append(object o) { builder.Append(o == null ? "null" : o.ToString()); return this; }
		public StringBuilder append(char c) { builder.Append(c); return this; }
		public StringBuilder append(int i) { builder.Append(i); return this; }
		public StringBuilder append(long l) { builder.Append(l); return this; }
		public int length() { return builder.Length; }
		public override string toString() { return builder.ToString(); }
	}

	public static class System
	{
		private static readonly global::System.DateTime epoch = new global::System.DateTime(1970, 1, 1, 0, 0, 0, global::System.DateTimeKind.Utc);

		public static long currentTimeMillis() { return (long)(global::System.DateTime.UtcNow - epoch).TotalMilliseconds; }

		public static void arraycopy(object src, int srcPos, object dest, int destPos, int length)
		{
			global::System.Array.Copy((global::System.Array)src, srcPos, (global::System.Array)dest, destPos, length);
		}
	}

	[global::System.Serializable]
	public sealed class Integer : Object
	{
		private readonly int value;
		private Integer(int value) { this.value = value; }
		/// <summary>
		/// Returns a new object on every call, and Equals is not overridden, so two Integers of one
		/// value compare unequal, unlike Java.
		/// </summary>
		public static Integer valueOf(int i) { return new Integer(i); }
		public int intValue() { return value; }
		public override string toString() { return value.ToString(); }

		/// <summary>Java's parseInt: an optional sign and digits of the radix only, else NumberFormatException.</summary>
		public static int parseInt(string s, int radix = 10)
		{
			if (s == null || !global::System.Text.RegularExpressions.Regex.IsMatch(s, radix == 16 ? "^[+-]?[0-9a-fA-F]+$" : "^[+-]?[0-9]+$"))
				throw new NumberFormatException("For input string: \"" + s + "\"");
			// Radixes other than 16 are read as decimal; in hex a minus sign fails and sixteen
			// digits wrap (ffffffffffffffff gives -1), and in decimal a trailing newline passes
			// because .NET's $ matches before it, all unlike Java.
			try { return radix == 16 ? checked((int)global::System.Convert.ToInt64(s.TrimStart('+'), 16)) : int.Parse(s, global::System.Globalization.CultureInfo.InvariantCulture); }
			catch (global::System.SystemException) { throw new NumberFormatException("For input string: \"" + s + "\""); }
		}
	}

	[global::System.Serializable]
	public class NumberFormatException : IllegalArgumentException
	{
		public NumberFormatException(string message) : base(message) { }
	}

	[global::System.Serializable]
	public sealed class Double : Object
	{
		private readonly double value;
		private Double(double value) { this.value = value; }
		public static Double valueOf(double d) { return new Double(d); }
		public double doubleValue() { return value; }
		public override string toString() { return value.ToString(global::System.Globalization.CultureInfo.InvariantCulture); }
	}

	[global::System.Serializable]
	public sealed class Boolean : Object
	{
		public static readonly Boolean TRUE = new Boolean(true);
		public static readonly Boolean FALSE = new Boolean(false);
		private readonly bool value;
		private Boolean(bool value) { this.value = value; }
		public static Boolean valueOf(bool b) { return b ? TRUE : FALSE; }
		public override string toString() { return value ? "true" : "false"; }
	}

	public static class Character
	{
		/// <summary>Digits give 0-9, letters 10-35, anything else -1.</summary>
		public static int getNumericValue(int c)
		{
			if (c >= '0' && c <= '9') return c - '0';
			if (c >= 'a' && c <= 'z') return c - 'a' + 10;
			if (c >= 'A' && c <= 'Z') return c - 'A' + 10;
			return -1;
		}
	}
}
