namespace TalneFen
{
	// =====================================================
	// For the sake of code maintainability,
	// we will always use CTQueue<T> (instead of Queue<T>)
	// raw Queue is not a thread-safe object!
	// =====================================================

	using System.Collections;
	using System.Collections.Generic;
	using System.Threading;

    /// <summary>
	/// C: Thread-safe Queue<br/>
   /// All public members are thread-safe (using locking: http://msdn.microsoft.com/en-us/library/39biet7w.aspx).
	/// [Thread Safety Example: http://msdn.microsoft.com/en-us/library/system.threading.monitor.aspx],
	/// and provide a limited subset (not all) of the Queue's member functions needed by this project.
   ///
	/// http://msdn.microsoft.com/en-us/library/dd267265.aspx
	/// </summary>
	public sealed class CTQueue<T> : Queue<T>
	{
		// Always lock this member (thread-safe):
		private readonly Queue<T> m_Queue;

		// http://msdn.microsoft.com/en-us/library/dd267265.aspx
		public CTQueue() { m_Queue = this; }
		public CTQueue(int capacity) : base(capacity) { m_Queue = this; }
		public CTQueue(IEnumerable<T> collection) : base(collection) { m_Queue = this; }

		// http://msdn.microsoft.com/en-us/library/s793z9y2.aspx
		// http://msdn.microsoft.com/en-us/library/system.collections.ienumerator.aspx
		public new IEnumerator<T> GetEnumerator()
		{
			// We need to make a copy of our Queue since an
			// IEnumerator based foreach loop will often iterate over the Queue
			// a different thread may be trying to add/remove items from the Queue.
			Queue<T> oQueueCopy;
			// The snapshot is taken on the first MoveNext, not when GetEnumerator is called. The
			// lock is released before the caller's loop body runs, so items enqueued or dequeued
			// during a foreach are not seen.
			lock (m_Queue) { oQueueCopy = new Queue<T>(m_Queue); }
			foreach (T oT in oQueueCopy) yield return oT;
		}

		// http://msdn.microsoft.com/en-us/library/x5b340ak.aspx
		public new void Enqueue(T item) { lock (m_Queue) { m_Queue.Enqueue(item); } }

		// http://msdn.microsoft.com/en-us/library/5kzkkt7f.aspx
		public new T Dequeue()
		{
			T oT;
			// On an empty queue, Queue<T>.Dequeue throws InvalidOperationException, and the lock
			// is released as the exception leaves.
			lock (m_Queue) { oT = m_Queue.Dequeue(); }
			return oT;
		}

		public void EnqueueAll(IEnumerable<T> ItemsToQueue)
		{
			// Holding the lock for the whole batch keeps the items contiguous, so no other
			// thread's items land between them.
			lock (m_Queue)
			{
				foreach (T oT in ItemsToQueue) m_Queue.Enqueue(oT);
			}
		}

		public void EnqueueAll(List<T> ItemsToQueue)
		{
			lock (m_Queue)
			{
				foreach (T oT in ItemsToQueue) m_Queue.Enqueue(oT);
			}
		}

		public List<T> DequeueAll()
		{
			List<T> cT = new List<T>();
			// The queue is drained under one lock. An empty queue gives an empty list rather than
			// an exception.
			lock (m_Queue)
			{
				while (m_Queue.Count > 0) cT.Add(m_Queue.Dequeue());
				return cT;
			}
		}
	}
	// end of class CTQueue
} // end of namespace
