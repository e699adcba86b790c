// Stand-in for the Java class library (java.io, java.nio): files, streams and the byte buffer the
// SDK calls, each handing on to .NET.
namespace java.io
{
	[global::System.Serializable]
	public class IOException : java.lang.Exception
	{
		public IOException() { }
		public IOException(string message) : base(message) { }
		public IOException(string message, global::System.Exception cause) : base(message, cause) { }
	}

	[global::System.Serializable]
	public class FileNotFoundException : IOException
	{
		public FileNotFoundException(string message) : base(message) { }
	}

	public class File : java.lang.Object
	{
		private readonly string path;
		public File(string path) { this.path = path; }
		public string getPath() { return path; }
	}

	public abstract class InputStream : java.lang.Object
	{
		internal abstract global::System.IO.Stream stream();
		public virtual void close() { stream().Dispose(); }
	}

	public class FileInputStream : InputStream
	{
		private readonly global::System.IO.Stream file;

		public FileInputStream(File file)
		{
			try { this.file = global::System.IO.File.OpenRead(file.getPath()); }
			catch (global::System.Exception e) when (e is global::System.IO.IOException || e is global::System.UnauthorizedAccessException || e is global::System.ArgumentException)
			{
				throw new FileNotFoundException(file.getPath() + " (" + e.Message + ")");
			}
		}

		internal override global::System.IO.Stream stream() { return file; }
	}

	public class ByteArrayOutputStream : java.lang.Object
	{
		private readonly global::System.IO.MemoryStream bytes = new global::System.IO.MemoryStream();
		public void write(int b) { bytes.WriteByte((byte)b); }
		public void write(byte[] b) { bytes.Write(b, 0, b.Length); }
		public void write(byte[] b, int off, int len) { bytes.Write(b, off, len); }
		public byte[] toByteArray() { return bytes.ToArray(); }
		public void reset() { bytes.SetLength(0); }
	}
}

namespace java.nio
{
	public class ByteBuffer : java.lang.Object
	{
		private readonly byte[] buffer;
		private int position;
		private ByteBuffer(int capacity) { buffer = new byte[capacity]; }
		public static ByteBuffer allocate(int capacity) { return new ByteBuffer(capacity); }

		/// <summary>Writes the int big-endian, Java's default byte order.</summary>
		public ByteBuffer putInt(int value)
		{
			// With fewer than four bytes left, the first bytes are written and then an
			// IndexOutOfRangeException is thrown, where Java writes nothing and throws
			// BufferOverflowException.
			for (int i = 3; i >= 0; i--) buffer[position++] = (byte)(value >> (8 * i));
			return this;
		}

		public byte[] array() { return buffer; }
	}
}

namespace java.nio.charset
{
	public class Charset : java.lang.Object
	{
		private readonly global::System.Text.Encoding charset;
		internal Charset(global::System.Text.Encoding charset) { this.charset = charset; }
		internal global::System.Text.Encoding encoding() { return charset; }
		/// <summary>
		/// An unknown name throws .NET's ArgumentException here, not Java's
		/// UnsupportedCharsetException.
		/// </summary>
		public static Charset forName(string name) { return new Charset(global::System.Text.Encoding.GetEncoding(name)); }
	}
}
