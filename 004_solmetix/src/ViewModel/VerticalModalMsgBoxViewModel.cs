/*
 * Same modal message box state as its base, under a separate type.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Windows;

namespace solmetix.ViewModel
{
   public class VerticalModalMsgBoxViewModel : ModalMsgBoxViewModel
    {
        public VerticalModalMsgBoxViewModel()
        {
        }
    }
}
