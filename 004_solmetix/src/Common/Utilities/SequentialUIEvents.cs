using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

namespace common.Utilities
{
	/// <summary>
	/// Sequential execution event in UI thread.
	/// </summary>
	public class SequentialUIEvents
	{
		/// <summary>
		/// Every handler runs on this object's Dispatcher. Passing null selects
		/// Application.Current.
		/// </summary>
		private DispatcherObject _dispatcherObj;
		private Task _lastTask;

		/// <summary>
		/// Gets / Sets the interval between each pair of events. 
		/// </summary>
		public int IntervalBetweenEvents { get; set; } = 100;
		private readonly object _lockObj = new object();

		/// <summary>
		/// A constructor.
		/// </summary>
		/// <param name="dispatcherObj">The dispatcher object used to get current dispatcher</param>
		public SequentialUIEvents(DispatcherObject dispatcherObj = null)
		{
			if (dispatcherObj == null)
			{
				_dispatcherObj = Application.Current;
			}
			else
			{
				_dispatcherObj = dispatcherObj;
			}
		}

		/// <summary>
		/// Push an non-async event handler.
		/// </summary>
		/// <param name="handler"></param>
		/// <returns></returns>
		public SequentialUIEvents Push(Action handler)
		{
			if (handler != null)
			{
				// The lock makes reading _lastTask and replacing it a single step, so concurrent
				// pushes chain one after another instead of onto the same task.
				lock (this._lockObj)
				{
					// When nothing is pending, the handler is dispatched at once with no pause.
					// IntervalBetweenEvents only delays handlers queued behind a pending one.
					if (this._lastTask == null || this._lastTask.IsCompleted == true)
					{
						this._lastTask = this._dispatcherObj?.Dispatcher.BeginInvoke(handler).Task;
					}
					else
					{
						// The async continuation yields a Task<Task>. Unwrap flattens it so the
						// next push chains onto this step.
						this._lastTask = this._lastTask.ContinueWith(async a =>
						{
							await await this._dispatcherObj?.Dispatcher.InvokeAsync(new Func<Task>(async () =>
							{
								// Zero or a negative interval disables the pause.
								if (this.IntervalBetweenEvents > 0)
								{
									await Task.Delay(IntervalBetweenEvents);
								}

								handler();
							}));
						}).Unwrap();
					}
				}
			}

			return this;
		}

		/// <summary>
		/// Push an async event handler.
		/// </summary>
		/// <param name="handler"></param>
		/// <returns></returns>
		public SequentialUIEvents Push(Func<Task> handler)
		{
			if (handler != null)
			{
				lock (_lockObj)
				{
					if (_lastTask == null || _lastTask.IsCompleted == true)
					{
						_lastTask = this._dispatcherObj?.Dispatcher.InvokeAsync(async () =>
						{
							await handler();
						}).Task.Unwrap();
					}
					else
					{
						_lastTask = _lastTask.ContinueWith(async t =>
						{
							await await this._dispatcherObj?.Dispatcher.InvokeAsync(async () =>
							{
								if (this.IntervalBetweenEvents > 0)
								{
									await Task.Delay(this.IntervalBetweenEvents);
								}

								await handler();
							});
						}).Unwrap();
					}
				}
			}

			return this;
		}
	}
}
