// Stand-in for the Java class library (java.util): the collections, dates, properties, random
// numbers and timer that the SDK and pollerLink call, each handing on to .NET.
using System.Collections.Generic;
using System.Threading;

namespace java.util
{
	public interface Iterator
	{
		bool hasNext();
		object next();
	}

	public interface Collection : global::System.Collections.IEnumerable
	{
		int size();
		bool add(object o);
		bool contains(object o);
		void clear();
		Iterator iterator();
		object[] toArray(object[] a);
	}

	public interface List : Collection
	{
		object get(int index);
	}

	public interface Set : Collection
	{
	}

	public interface Queue : Collection
	{
		bool offer(object o);
	}

	public interface Map
	{
		object put(object key, object value);
		object get(object key);
		object remove(object key);
		bool containsKey(object key);
		int size();
		void clear();
		Set keySet();
		Collection values();
	}

	/// <summary>A list over a .NET List; also serves keySet() and values() snapshots.</summary>
	[global::System.Serializable]
	public class ArrayList : java.lang.Object, List, Set
	{
		private readonly List<object> items;

		public ArrayList() { items = new List<object>(); }
		public ArrayList(Collection c) { items = new List<object>(); foreach (object o in c) items.Add(o); }
		internal ArrayList(IEnumerable<object> c) { items = new List<object>(c); }

		public int size() { return items.Count; }
		public bool add(object o) { items.Add(o); return true; }
		public bool contains(object o) { return items.Contains(o); }
		public void clear() { items.Clear(); }
		public object get(int index) { return items[index]; }
		public Iterator iterator() { return new EnumeratorIterator(items.ToArray()); }
		public global::System.Collections.IEnumerator GetEnumerator() { return items.GetEnumerator(); }

		public object[] toArray(object[] a)
		{
			if (a.Length < items.Count) a = (object[])global::System.Array.CreateInstance(a.GetType().GetElementType(), items.Count);
			items.CopyTo(a);
			return a;
		}

		public override string toString() { return "[" + string.Join(", ", items) + "]"; }
	}

	internal sealed class EnumeratorIterator : Iterator
	{
		private readonly object[] items;
		private int position;
		internal EnumeratorIterator(object[] items) { this.items = items; }
		public bool hasNext() { return position < items.Length; }
		public object next() { return items[position++]; }
	}

	/// <summary>A map over a .NET dictionary; every call holds the lock, so it also serves as ConcurrentHashMap.</summary>
	[global::System.Serializable]
	public class HashMap : java.lang.Object, Map
	{
		private readonly Dictionary<object, object> entries = new Dictionary<object, object>();

		public object put(object key, object value)
		{
			lock (entries) { object old; entries.TryGetValue(key, out old); entries[key] = value; return old; }
		}

		public object get(object key)
		{
			lock (entries) { object value; return key != null && entries.TryGetValue(key, out value) ? value : null; }
		}

		public object remove(object key)
		{
			lock (entries) { object old; if (entries.TryGetValue(key, out old)) entries.Remove(key); return old; }
		}

		public bool containsKey(object key) { lock (entries) return entries.ContainsKey(key); }
		public int size() { lock (entries) return entries.Count; }
		public void clear() { lock (entries) entries.Clear(); }
		public Set keySet() { lock (entries) return new ArrayList(entries.Keys); }
		public Collection values() { lock (entries) return new ArrayList(entries.Values); }
	}

	public static class Arrays
	{
		public static byte[] copyOfRange(byte[] original, int from, int to)
		{
			if (from > original.Length) throw new global::System.IndexOutOfRangeException();
			byte[] copy = new byte[to - from];
			global::System.Array.Copy(original, from, copy, 0, global::System.Math.Min(original.Length, to) - from);
			return copy;
		}

		public static byte[] copyOf(byte[] original, int length)
		{
			return copyOfRange(original, 0, length);
		}

		public static string toString(object[] a)
		{
			return a == null ? "null" : "[" + string.Join(", ", a) + "]";
		}
	}

	public class Random : java.lang.Object
	{
		private readonly global::System.Random random = new global::System.Random();
		public int nextInt(int bound) { return random.Next(bound); }
		public int nextInt() { return random.Next(int.MinValue, int.MaxValue); }
	}

	public class Date : java.lang.Object
	{
		private readonly global::System.DateTime time;
		public Date() : this(global::System.DateTime.Now) { }
		internal Date(global::System.DateTime time) { this.time = time; }
		internal global::System.DateTime toDateTime() { return time; }
		public long getTime() { return (long)(time.ToUniversalTime() - new global::System.DateTime(1970, 1, 1, 0, 0, 0, global::System.DateTimeKind.Utc)).TotalMilliseconds; }
	}

	public class Calendar : java.lang.Object
	{
		private global::System.DateTime time = global::System.DateTime.Now;
		public static Calendar getInstance() { return new Calendar(); }
		public void setTime(Date date) { time = date.toDateTime(); }
		public bool after(object when) { return when is Calendar && time > ((Calendar)when).time; }
	}

	/// <summary>Java properties files: key=value or key: value lines, # and ! comments.</summary>
	public class Properties : HashMap
	{
		public void load(java.io.InputStream stream)
		{
			foreach (string raw in new global::System.IO.StreamReader(stream.stream(), global::System.Text.Encoding.GetEncoding("ISO-8859-1")).ReadToEnd().Split('\n'))
			{
				string line = raw.Trim();
				if (line.Length == 0 || line[0] == '#' || line[0] == '!') continue;
				int split = line.IndexOfAny(new[] { '=', ':', ' ', '\t' });
				if (split < 0) { put(line, ""); continue; }
				string value = line.Substring(split + 1).TrimStart();
				if ((line[split] == ' ' || line[split] == '\t') && value.Length > 0 && (value[0] == '=' || value[0] == ':')) value = value.Substring(1).TrimStart();
				put(line.Substring(0, split), value);
			}
		}

		public string getProperty(string key) { return (string)get(key); }
	}

	public abstract class TimerTask : java.lang.Object, java.lang.Runnable
	{
		public abstract void run();
	}

	/// <summary>One background thread runs each scheduled task at a fixed delay until cancel(); a task that throws ends the timer, as in Java.</summary>
	public class Timer : java.lang.Object
	{
		private readonly object sync = new object();
		private bool cancelled;

		public void schedule(TimerTask task, long delay, long period)
		{
			new Thread(() =>
			{
				long wait = delay;
				while (true)
				{
					lock (sync)
					{
						if (!cancelled) Monitor.Wait(sync, (int)wait);
						if (cancelled) return;
					}
					try { task.run(); }
					catch (global::System.Exception e) { global::System.Console.Error.WriteLine("Exception in timer task: " + e); return; }
					wait = period;
				}
			}) { IsBackground = true }.Start();
		}

		public void cancel()
		{
			lock (sync) { cancelled = true; Monitor.PulseAll(sync); }
		}
	}
}
