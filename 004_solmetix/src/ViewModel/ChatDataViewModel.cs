/*
 * Holds the message list for a chat view. The ObservableCollection is created in the constructor,
 * so a bound list reflects messages added to or removed from it.
 */
using solmetix.Common;
using Microsoft.Extensions.DependencyInjection;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Collections.ObjectModel;
using System.Windows;

namespace solmetix.ViewModel
{
    public class ChatDataViewModel : ObservableObject
    {
        public ChatDataViewModel() : base()
        {
            Messages = new ObservableCollection<ChatMessageItem>();
        }

        public ObservableCollection<ChatMessageItem> Messages { get; set; }
    }
}
