/*
 * Holds a markdown string for binding; setting MarkDownText raises a change through
 * ObservableObject.SetProperty when the value differs.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Windows.Controls;
using System.Windows;
using CommunityToolkit.Mvvm.Input;
using System.Resources;
using System.Web.Caching;
using System.Web;
using static System.Net.Mime.MediaTypeNames;

namespace solmetix.ViewModel
{
    public class MarkDownViewModel : ObservableObject
    {
        string _MarkDownText = string.Empty;
        public MarkDownViewModel()
        {
        }

        public string MarkDownText
        {
            get { return _MarkDownText; }
            set { SetProperty(ref _MarkDownText, value); }
        }
    }
}
