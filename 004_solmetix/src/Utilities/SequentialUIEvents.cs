using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

namespace solmetix.Utilities
{
	/// <summary>
	/// Handle events that occur in sequence on the UI thread based on the main thread's event dispatcher.
	/// </summary>
	public class SequentialUIEvents
	{
		public int IntervalBetweenEvents
		{
			get; set;
		} = 100;

		private DispatcherObject _dispatcherObj;
		private Task _lastTask;
		private readonly object _lockObj = new();

		public SequentialUIEvents(DispatcherObject dispatcherObj = default)
		{
			// A null argument falls back to the application, so handlers run on the main UI
			// dispatcher.
			_dispatcherObj = dispatcherObj == null ? Application.Current : dispatcherObj;
		}

		/// <summary>
		/// Push a UI event into the UI event queue sequentially, make sure the events are executed in sequence on the UI thread after
		/// their last event was executed.
		/// </summary>
		/// <param name="handler">the event handler which should be executed on the UI thread</param>
		public void Push(Action handler)
		{
			lock (_lockObj)
			{
				// With nothing queued, the handler is dispatched at once without the interval
				// delay.
				if (_lastTask == null || _lastTask.IsCompleted)
				{
					// if there are no other UI events, invoke it directly
					var opsResult = _dispatcherObj?.Dispatcher.BeginInvoke(handler);
					_lastTask = opsResult?.Task;
				}
				else
				{
					// invoke it after last UI event handler completed
					_lastTask = _lastTask.ContinueWith(async _ =>
					{
						if (IntervalBetweenEvents > 0)
							await Task.Delay(IntervalBetweenEvents);

						if (_dispatcherObj is not null)
							await _dispatcherObj.Dispatcher.BeginInvoke(handler);
					}).Unwrap();
				}
			}
		}
	}
}
