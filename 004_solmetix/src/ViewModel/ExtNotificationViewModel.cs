/*
 * Holds the extra display data of a notification: a highlighted text and its color, an optional
 * large image and two notes. Setting LargeImage or Note1 also raises a change for the matching
 * Visibility property. Those Visibility properties have no field of their own and are computed
 * from the stored value, so a bound element collapses when the image is null or the note is empty.
 */
using System.Windows;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    public class ExtNotificationViewModel : NotificationViewModel
    {
        private string _specialText = string.Empty;
        /// <summary>
        /// Defaults to opaque black: alpha 255 and red, green and blue all 0.
        /// </summary>
        private System.Windows.Media.Color _specialTextColor = System.Windows.Media.Color.FromArgb(255, 0, 0, 0);
        private DrawingImage _largeImage = null;
        private string _note1 = string.Empty;
        private string _note2 = string.Empty;
        public ExtNotificationViewModel()
        {
        }
        public string SpecialText
        {
            set { SetProperty(ref _specialText, value); }
            get { return _specialText; }
        }

        public System.Windows.Media.Color SpecialTextColor
        {
            set { SetProperty(ref _specialTextColor, value); }
            get { return _specialTextColor; }
        }

        public DrawingImage LargeImage
        {
            set 
            { 
                SetProperty(ref _largeImage, value);
                // LargeImageVisibility is only computed, so without this notification a view would
                // keep the old visibility after the image changes.
                OnPropertyChanged("LargeImageVisibility");
            }
            get { return _largeImage; }
        }

        public Visibility LargeImageVisibility
        {
            get
            {
                // A null image, the initial state, gives Collapsed.
                if( _largeImage != null )
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public string Note1
        {
            set 
            { 
                SetProperty(ref _note1, value); 
                // Note1Visibility depends on Note1, so it is reported here; an empty or null note
                // gives Collapsed.
                OnPropertyChanged("Note1Visibility");
            }
            get { return _note1; }
        }

        public Visibility Note1Visibility
        {
            get
            {
                if (string.IsNullOrEmpty(Note1))
                    return Visibility.Collapsed;
                else
                    return Visibility.Visible;
            }
        }

        public string Note2
        {
            // Note2 has no visibility companion, so no extra change is raised.
            set { SetProperty(ref _note2, value); }
            get { return _note2; }
        }
    }
}
