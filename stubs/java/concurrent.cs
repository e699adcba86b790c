// Stand-in for the Java class library (java.util.concurrent): queues, latches, a fair semaphore
// and thread pools over .NET threads and monitors. A pool's shutdownNow() interrupts its running
// tasks, and every blocking call here then throws java.lang.InterruptedException, as in Java.
using System.Collections.Generic;
using System.Threading;

namespace java.util.concurrent
{
	public sealed class TimeUnit : java.lang.Object
	{
		public static readonly TimeUnit MILLISECONDS = new TimeUnit(1);
		private readonly long millis;
		private TimeUnit(long millis) { this.millis = millis; }
		public long toMillis(long duration) { return duration * millis; }
	}

	internal static class Interruptible
	{
		/// <summary>Waits on the monitor (held by the caller); a .NET interrupt becomes java.lang.InterruptedException.</summary>
		internal static bool wait(object monitor, int millis)
		{
			try { return Monitor.Wait(monitor, millis); }
			catch (ThreadInterruptedException) { throw new java.lang.InterruptedException(); }
		}
	}

	public interface BlockingQueue : java.util.Queue
	{
		object take();
	}

	[global::System.Serializable]
	public class LinkedBlockingQueue : java.lang.Object, BlockingQueue, global::System.Runtime.Serialization.ISerializable
	{
		private readonly LinkedList<object> items = new LinkedList<object>();

		public LinkedBlockingQueue() { }
		protected LinkedBlockingQueue(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) { }
		/// <summary>
		/// Serialization keeps no elements, so a deserialized queue comes back empty, whereas
		/// Java's LinkedBlockingQueue writes out and restores its contents.
		/// </summary>
		public virtual void GetObjectData(global::System.Runtime.Serialization.SerializationInfo info, global::System.Runtime.Serialization.StreamingContext context) { }

		public bool offer(object o)
		{
			if (o == null) throw new global::System.ArgumentNullException();
			lock (items) { items.AddLast(o); Monitor.PulseAll(items); }
			return true;
		}

		public bool add(object o) { return offer(o); }

		public object take()
		{
			lock (items)
			{
				while (items.Count == 0) Interruptible.wait(items, Timeout.Infinite);
				object o = items.First.Value;
				items.RemoveFirst();
				return o;
			}
		}

		public int size() { lock (items) return items.Count; }
		public bool contains(object o) { lock (items) return items.Contains(o); }
		public void clear() { lock (items) items.Clear(); }
		public Iterator iterator() { lock (items) return new java.util.ArrayList(items).iterator(); }
		public object[] toArray(object[] a) { lock (items) return new java.util.ArrayList(items).toArray(a); }
		public global::System.Collections.IEnumerator GetEnumerator() { lock (items) return new List<object>(items).GetEnumerator(); }
	}

	/// <summary>
	/// Adds no locking of its own and acts just as this HashMap does, whereas Java's
	/// ConcurrentHashMap is thread-safe and rejects null keys and values.
	/// </summary>
	[global::System.Serializable]
	public class ConcurrentHashMap : java.util.HashMap
	{
	}

	public class CountDownLatch : java.lang.Object
	{
		private long count;
		/// <summary>
		/// A negative count is accepted and acts like zero, where Java's constructor throws
		/// IllegalArgumentException.
		/// </summary>
		public CountDownLatch(int count) { this.count = count; }

		public void countDown()
		{
			lock (this) { if (count > 0 && --count == 0) Monitor.PulseAll(this); }
		}

		public void @await()
		{
			lock (this) { while (count > 0) Interruptible.wait(this, Timeout.Infinite); }
		}

		/// <summary>True when the count reached zero, false when the time ran out first.</summary>
		public bool @await(long timeout, TimeUnit unit)
		{
			global::System.DateTime end = global::System.DateTime.UtcNow.AddMilliseconds(unit.toMillis(timeout));
			lock (this)
			{
				while (count > 0)
				{
					int left = (int)(end - global::System.DateTime.UtcNow).TotalMilliseconds;
					if (left <= 0) return false;
					Interruptible.wait(this, left);
				}
				return true;
			}
		}
	}

	/// <summary>A semaphore that always hands out permits in arrival order (Java's fair mode).</summary>
	public class Semaphore : java.lang.Object
	{
		private readonly LinkedList<object> waiting = new LinkedList<object>();
		private int permits;

		/// <summary>
		/// The fair argument is ignored, so false still queues threads in arrival order.
		/// </summary>
		public Semaphore(int permits, bool fair) { this.permits = permits; }

		public void acquire()
		{
			lock (waiting)
			{
				LinkedListNode<object> ticket = waiting.AddLast(new object());
				try
				{
					while (waiting.First != ticket || permits == 0) Interruptible.wait(waiting, Timeout.Infinite);
				}
				catch (java.lang.InterruptedException)
				{
					waiting.Remove(ticket);
					Monitor.PulseAll(waiting);
					throw;
				}
				waiting.RemoveFirst();
				permits--;
				Monitor.PulseAll(waiting);
			}
		}

		public void release()
		{
			lock (waiting) { permits++; Monitor.PulseAll(waiting); }
		}
	}

	public interface ExecutorService
	{
		/// <summary>
		/// Returns no Future, so a task's result or exception cannot be seen, unlike Java's submit.
		/// </summary>
		void submit(java.lang.Runnable task);
		java.util.List shutdownNow();
	}

	public static class Executors
	{
		public static ExecutorService newFixedThreadPool(int threads) { return new ThreadPoolExecutor(threads); }
		/// <summary>
		/// Idle workers here wait until shutdownNow instead of ending after Java's sixty idle
		/// seconds, and newFixedThreadPool(0) gives this same unbounded pool where Java throws
		/// IllegalArgumentException.
		/// </summary>
		public static ExecutorService newCachedThreadPool() { return new ThreadPoolExecutor(0); }
	}

	/// <summary>
	/// Runs tasks on background threads: at most maxThreads of them (0: a new thread whenever none
	/// is idle). As with Java's submit, an exception from a task ends that task only.
	/// </summary>
	public class ThreadPoolExecutor : java.lang.Object, ExecutorService
	{
		private readonly int maxThreads;
		private readonly Queue<java.lang.Runnable> tasks = new Queue<java.lang.Runnable>();
		private readonly List<Thread> workers = new List<Thread>();
		private int idle;
		private bool shutdown;

		public ThreadPoolExecutor(int maxThreads) { this.maxThreads = maxThreads; }

		public void submit(java.lang.Runnable task)
		{
			lock (tasks)
			{
				if (shutdown) throw new RejectedExecutionException();
				tasks.Enqueue(task);
				if (idle > 0)
				{
					Monitor.Pulse(tasks);
				}
				else if (maxThreads == 0 || workers.Count < maxThreads)
				{
					Thread worker = new Thread(work) { IsBackground = true };
					workers.Add(worker);
					worker.Start();
				}
			}
		}

		private void work()
		{
			try
			{
				while (true)
				{
					java.lang.Runnable task;
					lock (tasks)
					{
						while (tasks.Count == 0)
						{
							if (shutdown) return;
							idle++;
							try { Monitor.Wait(tasks); }
							catch (ThreadInterruptedException) { }
							finally { idle--; }
						}
						task = tasks.Dequeue();
					}
					try { task.run(); }
					catch (global::System.Exception) { }
				}
			}
			catch (ThreadInterruptedException) { }
			finally
			{
				lock (tasks) workers.Remove(Thread.CurrentThread);
			}
		}

		/// <summary>Drops the queued tasks (returned) and interrupts every worker but the calling one.</summary>
		public java.util.List shutdownNow()
		{
			lock (tasks)
			{
				shutdown = true;
				java.util.ArrayList pending = new java.util.ArrayList();
				while (tasks.Count > 0) pending.add(tasks.Dequeue());
				foreach (Thread worker in workers)
				{
					if (worker != Thread.CurrentThread) worker.Interrupt();
				}
				Monitor.PulseAll(tasks);
				return pending;
			}
		}
	}

	[global::System.Serializable]
	public class RejectedExecutionException : java.lang.RuntimeException
	{
	}
}
