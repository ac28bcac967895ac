using System.Windows;
using System.Windows.Controls;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.ComponentModel;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Chat message input popup; it stays open after Send so several messages can be typed in a
    /// row.
    /// </summary>
    public class MessageInputDialogViewModel : BubbleDialogViewModel
    {
        public int MAX_INPUT_LENGTH = 8000;
        private string _inputText = string.Empty;

        public int CaretIndex { get; set; }

        public MessageInputDialogViewModel()
        {
            PopupWidth = 330;
            PopupHeight = 142;
            // The popup is kept open after Send because CloseUponClick is false.
            CloseUponClick = false;// keep the ChatMsgInput UI visible upon user's clicking the [Send] button(currently)
        }

        public string InputText
        {
            set {
                SetProperty(ref _inputText, value, "InputText");
            }
            get { 
                return _inputText;
            }
        }

        public void SendMsg()
        {
            // The fixed "RSChatMsgEnter" parameter marks a send, which Execute treats as not
            // ending the wait on the popup.
            Execute("RSChatMsgEnter");
        }

        public override void ApplySettingTo(Border border)
        {
            border.CornerRadius = CornerRadiusSetting;
            border.Width = PopupWidth;
            border.Height = PopupHeight;
            border.Margin = ContentMargin;
            border.HorizontalAlignment = LayerHorizontalAlignment;
            border.VerticalAlignment = LayerVerticalAlignment;
        }

        /// <summary>
        /// A send only notifies listeners; any other click also completes the awaiting task, so a
        /// caller awaiting ClickTask wakes only when the popup is dismissed.
        /// </summary>
        protected override void Execute(string param)
        {
            MessageBoxClick?.Invoke(param ?? "", this);
            if (param != "RSChatMsgEnter" && ClickTask != null)
            {
                // After the thread waiting for calcelation the task of pupup dialog has been cancelled,
                // AND the click process is required to execute subsequent process

                // Now the Execte process is performed,
                // Terminating remaining process that still waiting for user's response
                TerminateAwaitingSource(param);
            }
        }
    }
}
