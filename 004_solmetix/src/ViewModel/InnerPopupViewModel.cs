using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Threading.Tasks;
using solmetix.Controls;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Invoked with the clicked button's command parameter, or "" when it is null, and with the
    /// popup view model.
    /// </summary>
    public delegate void MessageBoxClickDelegate(string clickedButton, object vmSrc);

    /// <summary>
    /// Base for in-window popups: it routes button commands, keeps per-key click handlers, and lets
    /// callers await a click through a shared list of tasks.
    /// </summary>
    public class InnerPopupViewModel: ObservableObject, IInnerPopup
    {
        /// <summary>
        /// Shared by every popup, so IsShowControl reports whether any popup is shown, not only
        /// this one.
        /// </summary>
        public static int ReferenceCount { get; private set; } = 0;
        public string TabUIKey { get; set; } = string.Empty;
        public RelayCommand<string> CommandAction { get; set; }
        public TaskCompletionSource<string> ClickTask;
        public MessageBoxClickDelegate MessageBoxClick;
        public RelayCommand<string> TabAction { get; set; }
        public bool CloseUponClick { get; set; } = true;

        public InnerPopupViewModel()
        {
            CommandAction = new RelayCommand<string>(Execute, CanExecute);
            TabAction = new RelayCommand<string>(TabExecute, (string param) => { return true; });
        }

        // HMI做mask蓋頁面用的變數
        public virtual bool IsShowControl
        {
            set
            {
                if( value )
                {
                    // Showing increments the count and hiding decrements it, stopping at zero, so
                    // unpaired hides cannot make it negative.
                    ReferenceCount++;
                }
                else if( ReferenceCount > 0 )
                {
                    ReferenceCount--;
                }
                OnPropertyChanged("IsShowControl");
            }
            get => ReferenceCount > 0;
        }
        public object PopupObj { set; get; }
        private bool _IsShowBackgroudView = false;
        // 跳出全版mask 2023年11月27日
        public bool IsShowBackgroudView
        {
            set
            {
                SetProperty(ref _IsShowBackgroudView, value);
            }
            get => _IsShowBackgroudView;
        }

        private double _BackgroundOpacity = 0.5;
        public double BackgroundOpacity
        {
            set
            {
                SetProperty(ref _BackgroundOpacity, value);
            }
            get => _BackgroundOpacity;
        }

        private double _popupWidth = 352;
        private double _popupHeight = 150;
        public double PopupWidth
        {
            set => SetProperty(ref _popupWidth, value);
            get => _popupWidth;
        }

        public double PopupHeight
        {
            set => SetProperty(ref _popupHeight, value);
            get => _popupHeight;
        }

        public static List<TaskCompletionSource<string>> TasksWaiting4Completion { get; } = new List<TaskCompletionSource<string>>();

        private static readonly object _lockTaskSource = new object();
        protected virtual bool CanExecute(string param) => true;
        /// <summary>
        /// Listeners are notified before the waiting task completes, so their work runs before an
        /// awaiting caller resumes.
        /// </summary>
        protected virtual void Execute(string param)
        {
            MessageBoxClick?.Invoke(param ?? "", this);
            if (ClickTask != null)
            {
                // After the thread waiting for calcelation the task of pupup dialog has been cancelled,
                // AND the click process is required to execute subsequent process

                // Now the Execte process is performed,
                // Terminating remaining process that still waiting for user's response
                TerminateAwaitingSource(param);
            }
        }

        protected virtual void TabExecute(string param)
        {
        }

        public Action OnFocusMove { set; get; }

        /// <summary>
        /// To raise a key event on the element that currently has the keyboard focus
        /// </summary>
        /// <returns>true if the event has been raised</returns>
        public bool RedirectKey(Key key, bool down)
        {
            bool redirected = false;
            if (Keyboard.FocusedElement is UIElement target)
            {
                // The timestamp uses Environment.TickCount, the same millisecond clock that input
                // events use.
                var keyArgs = new KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(target), Environment.TickCount, key)
                {
                    RoutedEvent = down ? Keyboard.KeyDownEvent : Keyboard.KeyUpEvent
                };
                target.RaiseEvent(keyArgs);
                redirected = true;
            }
            return redirected;
        }

        private Dictionary<string, Action<object>> _clickHandlers = new Dictionary<string, Action<object>>();
        /// <summary>
        /// A repeated key replaces the earlier handler rather than throwing; a null array is
        /// ignored.
        /// </summary>
        public void RegisterHandlers(KeyValuePair<string, Action<object>>[] handlers)
        {
            if (handlers == null)
            {
                return;
            }

            foreach (var pair in handlers)
            {
                if (_clickHandlers.ContainsKey(pair.Key))
                {
                    _clickHandlers[pair.Key] = pair.Value;
                }
                else
                {
                    _clickHandlers.Add(pair.Key, pair.Value);
                }
            }
        }
        public bool GetHandler(string param, out Action<object> handler)
        {
            bool rc = false;
            handler = null;
            // TryGetValue throws on a null key, so param must not be null.
            if (_clickHandlers.TryGetValue(param, out Action<object> act))
            {
                handler = act;
                rc = true;
            }
            return rc;
        }

        /// <summary>
        /// To enable a task to wait for user's click on the pupup dialog
        /// </summary>
        /// <returns>the amount of tasks waiting</returns>
        public int CreateAwaitingSource()
        {
            int count = 0;
            lock (_lockTaskSource)
            {
                // At most one pending task is kept per popup; a second call reuses it and only
                // returns the count.
                if (this.ClickTask == null || this.ClickTask.Task.IsCompleted)
                {
                    this.ClickTask = new TaskCompletionSource<string>();
                    TasksWaiting4Completion.Add(ClickTask);
                }
                count = TasksWaiting4Completion.Count;
            }
            return count;
        }

        /// <summary>
        /// To terminate a task's waiting on the pupup dialog,  return current number of tasks
        /// </summary>
        /// <param name="param">the terminating semantic</param>
        /// <returns>the amount of tasks in charge</returns>
        public int TerminateAwaitingSource(string param = "")
        {
            int count = 0;
            if (ClickTask != null)
            {
                // To help the task finished on the awating point
                ClickTask.TrySetResult(param);
                lock (_lockTaskSource)
                {
                    // Terminate this task
                    TasksWaiting4Completion.Remove(ClickTask);
                    ClickTask = null;
                    count = TasksWaiting4Completion.Count;
                }
            }
            return count;
        }

        /// <summary>
        /// To terminate every task waiting on the pupup dialogs with an empty result
        /// </summary>
        public static void TerminateAllAwaitingSources()
        {
            lock (_lockTaskSource)
            {
                // Each waiter is completed with "" so awaiting callers can tell a forced close
                // from a button click.
                for (int i = 0; i < TasksWaiting4Completion.Count; i++)
                {
                    var task = TasksWaiting4Completion[i];
                    task.TrySetResult("");
                    TasksWaiting4Completion[i] = null;
                }
                TasksWaiting4Completion.Clear();
            }
        }
    }
}
