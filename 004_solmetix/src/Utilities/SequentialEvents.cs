/*
 * Chains each pushed action, under a lock, as a continuation of the previous push, and invokes it
 * after an optional IntervalBetweenEvents-millisecond delay.
 */
using System;
using System.Threading.Tasks;

namespace solmetix.Utilities
{
	public class SequentialEvents
	{
		private Task _lastTask = Task.CompletedTask;
		private readonly object _lock = new();

		public SequentialEvents()
		{
		}

		public int IntervalBetweenEvents { get; set; }

		public void Push(Action handler)
		{
			lock (_lock)
			{
				_lastTask = _lastTask.ContinueWith(async _ =>
				{
					if (IntervalBetweenEvents > 0)
						await Task.Delay(IntervalBetweenEvents);

					handler?.Invoke();
				});
			}
		}
	}
}
