/*
 * Holds the download link text for the add-computer full-page dialog. The link is stored through
 * SetProperty, so a bound view refreshes when it is set.
 */
using solmetix.Common;
using solmetix.Properties;
using solmetix.Utilities;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Net.Http;
using CommunityToolkit.Mvvm;
using System.Text.Json.Serialization;
using solmetix.Log;
using solmetix.Common.ToolSession;
using System.Windows.Media.Animation;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Media.TextFormatting;

namespace solmetix.ViewModel
{
    public class AddComputerDialogViewModel : FullPageDialogViewModel
    {
        private string _downloadLink = string.Empty;

        public AddComputerDialogViewModel() : base()
        {
        }

        public string DownloadLink
        {
            get => _downloadLink;
            // SetProperty raises PropertyChanged only when the new value differs from the stored
            // one.
            set => SetProperty(ref _downloadLink, value);
        }
    }
}
