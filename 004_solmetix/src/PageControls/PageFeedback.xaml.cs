/*
 * Support and feedback page. At construction, the description text is filled in with the feedback
 * address. The first Loaded event sets the logo, keeps the TabFeedback view model and tells its
 * background task that binding is done. The buttons open a mail draft with the account in the
 * subject, run the business-support command through the view model, or close the hosting window.
 */
using System.Windows;
using System.Windows.Controls;

using solmetix.Controls;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;


namespace solmetix.PageControls
{
    /// <summary>
    /// feedback page control - support & feedback page
    /// </summary>
    public partial class PageFeedback : UserControl, ILogSource
    {
        public string ModuleName { get { return "PageFeedback"; } }

        /// <summary>
        /// Set on the first load; the button handlers read it.
        /// </summary>
        TabFeedback? _dataContext = null;

        public PageFeedback()
        {
            InitializeComponent();
            this.TextBlockFeedbackDescription.Text = string.Format(Properties.Resources.IDS_FEEDBACK_DESC, Consts.FEEDBACK_EMAIL);

            this.Loaded += new RoutedEventHandler(OnLoaded);
        }

        void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Unsubscribing itself means the rest of this handler runs only on the first Loaded.
            this.Loaded -= OnLoaded;

            // Takes the 16-pixel frame from the application icon resource.
            this.ImageLogo.Source = ImagingUtil.LoadIconFrame("pack://application:,,,/IRISServ_Biz.ico", 16);

            if (this.DataContext is TabFeedback viewModel)
            {
                this._dataContext = viewModel;

                // Notify binding done. do background action. 
                if (null != _dataContext)
                {
                    {
                        // The notification is sent only when the view model's BackgroundTask
                        // implements IDataBindingNotification.
                        IDataBindingNotification? dataBindingTask = _dataContext.BackgroundTask as IDataBindingNotification;
                        dataBindingTask?.OnPageLoaded(_dataContext);
                    }
                }
            }
        }

        // send email
        private void ButtonSendEmail_Click(object sender, RoutedEventArgs args)
        {
            string email = Consts.FEEDBACK_EMAIL;
            // A null view model or a null account gives an empty substitution in the subject
            // format.
            string subject = string.Format(solmetix.ViewModel.StringSources.IDS_FEEDBACK_EMAIL_SUBJECT, _dataContext?.Account);

            // open mail client with the defined subject.
            SRProcess.Mailto(email, subject, "");
        }

        private void ButtonSupport_Click(object sender, RoutedEventArgs args)
        {
            this._dataContext.CommandAction.Execute("ShowBusinessSupport");
        }

        private void btnClose_Click(object sender, RoutedEventArgs args)
        {
            // GetWindow returns null when the control is not hosted in a Window, in which case
            // nothing is closed.
            Window? wnd = Window.GetWindow(this);
            if (null != wnd)
            {
                wnd.Close();
            }
        }
    }
}
