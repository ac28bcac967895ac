/*
 * A general-settings options page that takes a TabOptionConfig at construction but only makes it
 * the DataContext once the control has loaded. On load it trims the feature descriptions, sets the
 * theme and new-session radio buttons from the session preferences, and gives the view model a map
 * from controls to mostly resource property names through OptionGeneralString. Hyperlinks open
 * through the shell, the reset button sends a command string through the view model's
 * CommandAction, and the scroll handler narrows the right margin while a vertical scrollbar shows.
 */
using common.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.ViewModel;

namespace solmetix.PageControls
{

    public partial class OptionGeneral : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds the view model from the constructor until OnLoaded; it may be null, which InitUI
        /// and ClearOSCBtn_Click check for.
        /// </summary>
        private TabOptionConfig _dataContext;
        public OptionGeneral(TabOptionConfig dataContext)
        {
            _dataContext = dataContext;
            this.InitializeComponent();
            this.Loaded += OnLoaded;
        }

        /// <summary>
        /// DataContext has to be assigned before InitStringList, which casts DataContext and would
        /// dereference null otherwise. WPF can raise Loaded again when the control is re-added to
        /// the visual tree, so this whole setup can run more than once.
        /// </summary>
        private void OnLoaded(object sender, System.Windows.RoutedEventArgs args)
        {
            this.DataContext = _dataContext;
            InitUI();
            InitStringList();
        }

        private void InitUI()
        {
            AutoPopSessionNotesToggle.ImageURI = new Uri(Consts.URL_SESSION_NOTE_LEARN_MORE);
            splitString(ThemeDesc, Properties.Resources.IDS_V4_FEATURE_DESC);
            splitString(NewSessionDesc, Properties.Resources.IDS_V4_FEATURE_DESC);
            ThemeLearnMoreLink.NavigateUri = new Uri(solmetix.definitions.Consts.URL_V4_LEARN_MORE);
            // InitTheme runs before Preference.Theme is read below.
            _dataContext?.InitTheme();

            if (_dataContext != null)
            {
                // Only Default and Dark are tested, so every other theme value checks the Auto
                // button.
                if (_dataContext.SessionData.Preference.Theme == ThemeMode.Default)
                {                 
                    ThemeLightRadioBtn.IsChecked = true;
                    ThemeDarkRadioBtn.IsChecked = false;
                    ThemeAutoRadioBtn.IsChecked = false;
                }
                else if (_dataContext.SessionData.Preference.Theme == ThemeMode.Dark)
                {
                    ThemeLightRadioBtn.IsChecked = false;
                    ThemeDarkRadioBtn.IsChecked = true;
                    ThemeAutoRadioBtn.IsChecked = false;
                }
                else
                {
                    ThemeLightRadioBtn.IsChecked = false;
                    ThemeDarkRadioBtn.IsChecked = false;
                    ThemeAutoRadioBtn.IsChecked = true;
                }

                // True selects the tab button and false selects the window button, so exactly one
                // is checked.
                if (_dataContext.SessionData.Preference.NewSessionToTab)
                {
                    NewWindowRadioBtn.IsChecked = false;
                    NewTabRadioBtn.IsChecked = true;
                }
                else
                {
                    NewWindowRadioBtn.IsChecked = true;
                    NewTabRadioBtn.IsChecked = false;
                }
            }
        }

        private void InitStringList()
        {
            // Values are the property names that nameof yields, such as "IDS_OPTIONS_GENERAL", not
            // the localized text. ClearOSCToggle is the exception and gets a literal string.
            Dictionary<DependencyObject, string> contentMap = new Dictionary<DependencyObject, string>();
            contentMap[this.GeneralTitle] = nameof(Properties.Resources.IDS_OPTIONS_GENERAL);
            contentMap[ShowSysTrayToggle] = nameof(Properties.Resources.IDS_OPTIONS_CLOSE_MINI2_STSTRAY);
            contentMap[FeedbackToggle] = nameof(Properties.Resources.IDS_OPTIONS_FEEDBACK);
            contentMap[FeedbackDes] = nameof(Properties.Resources.IDS_OPTIONS_FEEDBACK_HINT);
            contentMap[AutoPopSessionNotesToggle] = nameof(Properties.Resources.IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END);
            contentMap[ThemeTitle] = nameof(Properties.Resources.IDS_V4_THEME);
            contentMap[ThemeDesc] = nameof(Properties.Resources.IDS_V4_FEATURE_DESC);
            contentMap[ThemeLightRadioBtn] = nameof(Properties.Resources.IDS_V4_THEME_LIGHT);
            contentMap[ThemeDarkRadioBtn] = nameof(Properties.Resources.IDS_V4_THEME_DARK);
            contentMap[ThemeAutoRadioBtn] = nameof(Properties.Resources.IDS_V4_THEME_AUTO);
            contentMap[NewSessionTitle] = nameof(Properties.Resources.IDS_V4_NEW_SESSION);
            contentMap[NewSessionDesc] = nameof(Properties.Resources.IDS_V4_FEATURE_DESC);
            contentMap[NewWindowRadioBtn] = nameof(Properties.Resources.IDS_V4_NEW_WINDOW);
            contentMap[NewTabRadioBtn] = nameof(Properties.Resources.IDS_V4_NEW_TAB);
            contentMap[ClearOSCToggle] = "Reset setting";
            ((TabOptionConfig)this.DataContext).OptionGeneralString = contentMap;
        }
        /// <summary>
        /// The event is marked handled even when Process.Start throws, and the exception is
        /// swallowed. UseShellExecute lets the shell open the URL in the default handler, and
        /// FileName replaces the constructor's ToString value with AbsoluteUri.
        /// </summary>
        private void Link_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs args)
        {
            try
            {
                Process.Start(new ProcessStartInfo(args.Uri.ToString()) { FileName = args.Uri.AbsoluteUri, UseShellExecute = true });
                args.Handled = true;
            }
            catch (Exception)
            {
                args.Handled = true;
            }
        }

        private void ClearOSCBtn_Click(object sender, RoutedEventArgs e)
        {
            // Formats to "ClearOsc``".
            string cmdStr = string.Format("{0}{1}", "ClearOsc", "``");
            _dataContext?.CommandAction.Execute(cmdStr);
        }

        /// <summary>
        /// Unchecks the other button so the pair stays mutually exclusive.
        /// </summary>
        private void NewTabRadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            NewWindowRadioBtn.IsChecked = false;
        }

        private void NewWindowRadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            NewTabRadioBtn.IsChecked = false;
        }

        /// <summary>
        /// Keeps only the text before the first "{0}", so "Try it {0} now" becomes "Try it ", and a
        /// string with no placeholder is shown whole.
        /// </summary>
        private void splitString(TextBlock txtBlock, string str)
        {
            string[] parts = str.Split("{0}");
            if (parts.Length > 0)
            {
                txtBlock.Inlines.Clear();
                txtBlock.Inlines.Add(parts[0]);
            }
        }

        /// <summary>
        /// Subtracts 8 from the 24 right margin, giving 16, while the vertical scrollbar is
        /// visible.
        /// </summary>
        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (scr.ComputedVerticalScrollBarVisibility == Visibility.Visible)
                GeneralGrid.Margin = new Thickness(0, 0, 24 - 8, 0);                    
            else
                GeneralGrid.Margin = new Thickness(0, 0, 24 , 0);
        }
    }
}
