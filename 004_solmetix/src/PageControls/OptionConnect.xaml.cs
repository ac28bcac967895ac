/*
 * Builds and drives the connection options page, with the TabOptionConfig passed to the
 * constructor as its data context; every handler reads and writes settings through that object.
 * The constructor wires it up and then runs InitUI and InitStringList in order. InitUI fills the
 * session-recording texts and link, then calls InitSessionRecordingInfo to show or hide the
 * team-policy panel. InitStringList hands the view model a map from controls to resource key
 * names. The remaining handlers react to user clicks: choosing or resetting the recording folder
 * and saving it, opening links in the shell, expanding the policy details, and adjusting the
 * margin when the scroll bar appears.
 */
using common.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.TabOptionConfig;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaktionslogik für OptionConnect.xaml
    /// </summary>
    public partial class OptionConnect : UserControl
    {
        /// <summary>
        /// Tracks whether the team-policy details grid is expanded; it starts false, matching the
        /// grid being collapsed in InitSessionRecordingInfo, and IconButton_Click flips it.
        /// </summary>
        private bool _showSessionRecordingControlledByTeamInfo;

        /// <summary>
        /// InitializeComponent must run first because it creates the named elements the init
        /// methods fill, and DataContext must be set before InitUI and InitStringList because every
        /// method here casts DataContext to TabOptionConfig.
        /// </summary>
        public OptionConnect(TabOptionConfig dataContext)
        {
            InitializeComponent();
            DataContext = dataContext;

            InitUI();
            InitStringList();
        }

        private void InitUI()
        {
            ((TabOptionConfig)DataContext).InitConnectComboBoxOption();
            // The initial path text comes from the view model's SessionRecordingPath; the folder
            // buttons later overwrite it with SessionRecordingInformation paths.
            FilePathTextBlock.Text = ((TabOptionConfig)DataContext).SessionRecordingPath;

            SessionRecordingLearnMoreLink.NavigateUri = new Uri(Consts.URL_SESSION_RECORDING_LEARN_MORE_STB);

            // Splits the localized sentence at its placeholder so the team-settings text can be
            // inserted as its own inline; e.g. "A {0} B" splits into "A " and " B", rebuilt as "A
            // " + team settings + " B". With no placeholder the whole text is temp[0] and the
            // team-settings text is appended after it; pieces beyond a second placeholder are
            // dropped.
            System.String[] temp = solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CONTROLLED_BY_TEAM.Split("{0}");
            if (temp.Length > 0)
            {
                // Clearing first replaces any inlines from the XAML instead of adding to them.
                SessionRecordingInfoTextBlock.Inlines.Clear();
                SessionRecordingInfoTextBlock.Inlines.Add(temp[0]);
                SessionRecordingInfoTextBlock.Inlines.Add(solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_TEAM_SETTINGS);

                if (temp.Length > 1)
                {
                    SessionRecordingInfoTextBlock.Inlines.Add(temp[1]);
                }
            }

            // Only the text before the "({0})" placeholder is kept as the title; e.g. "Title
            // ({0})" gives "Title ".
            temp = solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING.Split("({0})");

            if (temp.Length > 0)
            {
                SessionRecordingTitle.Inlines.Clear();
                SessionRecordingTitle.Inlines.Add(temp[0]);
            }

            InitSessionRecordingInfo();
        }

        private void InitStringList()
        {
            // Each entry pairs a control with the name of a resource key, not the resolved text;
            // the map is handed to the view model as OptionConnectString.
            System.Collections.Generic.Dictionary<DependencyObject, String> listConnect = new System.Collections.Generic.Dictionary<DependencyObject, String>
            {
                { KeyBoardMappingToggle, "IDS_DLG_OPT_GEN_TXT_KEYBOARD_MAPPING" },
                { KeyBoardMappingDes, "IDS_DLG_OPT_GEN_TXT_KEYBOARD_MAPPING_DESC" },
                { PrintScreenToggle, "IDS_DLG_OPT_GEN_TXT_PRINT_SCREEN" },
                { PrintScreenDes, "IDS_DLG_OPT_GEN_TXT_PRINT_SCREEN_DESC" },
                { ShowSolidColorToggle, "IDS_OPTIONS_SHOW_SOLID_COLOR" },
                { ShowSolidColorDes, "IDS_OPTIONS_OPTIMIZE_NETWORK_HINT" },
                { AllowScreenSaverToggle, "IDS_OPTIONS_ALLOW_SCREENSAVER" },
                { TxtBlockCursorControl, "IDS_OPTIONS_CURSOR_CONTROL" },
                { ShowRemoteCursorDes , "IDS_OPTIONS_SHOW_REMOTE_CURSOR_DESC" },
                { EdgePanningToggle, "IDS_OPTIONS_EDGE_PANNING" },
                { EdgePanningDes , "IDS_OPTIONS_EDGE_PANNING_DESC" },

                { RemotePrintTxt, "IDS_MENU_FILE_SETUP_REMOTEPRINT" },

                { FullControlUnattendedToggle, "IDS_OPTIONS_FULLCONTROL_UNATTENDED" },
                { FullControlUnattendedDes, "IDS_OPTIONS_FULLCONTROL_UNATTENDED_HINT" },
                { FullControlAttendedToggle, "IDS_OPTIONS_FULLCONTROL_ATTENDED" },
                { FullControlAttendedDes, "IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_STB" },

                { ClipboardSyncUnattendedToggle, "IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED" },
                { ClipboardSyncUnattendedDes, "IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED_HINT" },
                { ClipboardSyncAttendedToggle, "IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED" },
                { ClipboardSyncAttendedDes, "IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_STB" },
            };

            ((TabOptionConfig)DataContext).OptionConnectString = listConnect;
        }

        #region Event Handler

        private void Link_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs args)
        {
            try
            {
                // Launches the link's absolute URI through the shell so the default browser opens
                // it.
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(args.Uri.ToString()) { FileName = args.Uri.AbsoluteUri, UseShellExecute = true });
                args.Handled = true;
            }
            catch (Exception)
            {
                // A failed launch is swallowed, and the event is still marked handled so
                // navigation is not attempted in-place.
                args.Handled = true;
            }
        }

        /// <summary>
        /// Resets the stored path to DefaultPath, shows it, and persists it through SaveOption with
        /// the SessionRecordingFilePath id.
        /// </summary>
        private void DefaultFolderBtn_Click(object sender, RoutedEventArgs e)
        {
            ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.Path = ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.DefaultPath;
            FilePathTextBlock.Text = ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.DefaultPath;
            ((TabOptionConfig)DataContext).SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.SessionRecordingFilePath);
        }

        private void CustomFolderBtn_Click(object sender, RoutedEventArgs e)
        {
            // The Windows Forms folder dialog is used from WPF; ShowDialog blocks until the user
            // closes it.
            System.Windows.Forms.FolderBrowserDialog folderDialog = new System.Windows.Forms.FolderBrowserDialog();
            System.Windows.Forms.DialogResult result = folderDialog.ShowDialog();

            // On OK the selected folder is stored, shown and saved with the
            // SessionRecordingFilePath id.
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                if (result.ToString() != String.Empty)
                {
                    ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.Path = folderDialog.SelectedPath;
                    FilePathTextBlock.Text = folderDialog.SelectedPath;
                }
                else
                {
                    ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.Path = ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.DefaultPath;
                    FilePathTextBlock.Text = ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.DefaultPath;

                }
                ((TabOptionConfig)DataContext).SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.SessionRecordingFilePath);
            }
            else
            {
                // On cancel nothing is saved; the text is refreshed from the currently stored
                // Path.
                FilePathTextBlock.Text = ((TabOptionConfig)DataContext).SessionData.Preference.SessionRecordingInformation.Path;
            }
        }

        private bool IsSessionRecordingControlledByTeam()
        {
            // Recording counts as team-controlled when a forced-recording policy applies for
            // either argument (true or false) and no policy exemption is in effect.
            return (((TabOptionConfig)DataContext).SessionData.IsForceSessionRecordingByPolicy(true) || ((TabOptionConfig)DataContext).SessionData.IsForceSessionRecordingByPolicy(false)) && !((TabOptionConfig)DataContext).SessionData.IsSessionRecordingPolicyExemption();
        }

        private void InitSessionRecordingInfo()
        {
            // When team-controlled, the summary grid is shown but its details grid starts
            // collapsed until IconButton_Click expands it.
            if (IsSessionRecordingControlledByTeam())
            {
                SessionRecordingControlledByTeamGrid.Visibility = System.Windows.Visibility.Visible;
                SessionRecordingControlledByTeamInfoGrid.Visibility = System.Windows.Visibility.Collapsed;
                var sessionData = ((TabOptionConfig)DataContext).SessionData;
                // Information for the false argument fills the fields without the SOS suffix, and
                // information for the true argument fills the SOS-suffixed fields.
                var sosPolicy = sessionData.GetForceSessionRecordingByPolicyInfo(false);
                var ssPolicy = sessionData.GetForceSessionRecordingByPolicyInfo(true);

                if (sosPolicy != null)
                {
                    // A null StoragePath shows the local status with the user's own Path, an empty
                    // string shows the default status with DefaultPath, and any other value shows
                    // that policy path; the tooltip repeats the path so long values stay readable.
                    if (sosPolicy.StoragePath == null)
                    {
                        AutoRecordingStatus.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_ON_LOCAL;
                        StoragePathTxt.Text = sessionData.Preference.SessionRecordingInformation.Path;
                        StoragePathTxt.ToolTip = sessionData.Preference.SessionRecordingInformation.Path;
                    }
                    else if (sosPolicy.StoragePath == "")
                    {
                        AutoRecordingStatus.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_ON_DEFAULT;
                        StoragePathTxt.Text = sessionData.Preference.SessionRecordingInformation.DefaultPath;
                        StoragePathTxt.ToolTip = sessionData.Preference.SessionRecordingInformation.DefaultPath;
                    }
                    else
                    {
                        AutoRecordingStatus.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_ON;
                        StoragePathTxt.Text = sosPolicy.StoragePath;
                        StoragePathTxt.ToolTip = sosPolicy.StoragePath;
                    }

                    // A MaxSizeMb of 0 means no limit; otherwise the number is followed by the
                    // unit resource, e.g. 500 gives "500 " plus the unit.
                    if (sosPolicy.MaxSizeMb == 0)
                    {
                        SizeLimitTxt.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_UNLIMITITED_SIZE;
                    }
                    else
                    {
                        SizeLimitTxt.Text = String.Format("{0} {1}", sosPolicy.MaxSizeMb, solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_SIZE_UNIT);
                    }
                }
                else
                {
                    // Without policy information these literal, non-localized placeholder texts
                    // are shown.
                    AutoRecordingStatus.Text = "off";
                    StoragePathTxt.Text = "--";
                    SizeLimitTxt.Text = "none";
                }

                if (ssPolicy != null)
                {
                    // Same three-way StoragePath choice as above: null uses Path, empty uses
                    // DefaultPath, otherwise the policy path.
                    if (ssPolicy.StoragePath == null)
                    {
                        AutoRecordingStatusSOS.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_ON_LOCAL;
                        StoragePathSOSTxt.Text = sessionData.Preference.SessionRecordingInformation.Path;
                        StoragePathSOSTxt.ToolTip = sessionData.Preference.SessionRecordingInformation.Path;
                    }
                    else if (ssPolicy.StoragePath == "")
                    {
                        AutoRecordingStatusSOS.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_ON_DEFAULT;
                        StoragePathSOSTxt.Text = sessionData.Preference.SessionRecordingInformation.DefaultPath;
                        StoragePathSOSTxt.ToolTip = sessionData.Preference.SessionRecordingInformation.DefaultPath;
                    }
                    else
                    {
                        AutoRecordingStatusSOS.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_ON;
                        StoragePathSOSTxt.Text = ssPolicy.StoragePath;
                        StoragePathSOSTxt.ToolTip = ssPolicy.StoragePath;
                    }

                    // 0 shows the unlimited text; any other value is formatted as number plus
                    // unit.
                    if (ssPolicy.MaxSizeMb == 0)
                    {
                        SizeLimitSOSTxt.Text = solmetix.Properties.Resources.IDS_SESSIONRECORDING_UNLIMITITED_SIZE;
                    }
                    else
                    {
                        SizeLimitSOSTxt.Text = String.Format("{0} {1}", ssPolicy.MaxSizeMb, solmetix.Properties.Resources.IDS_SESSIONRECORDING_TEAM_SIZE_UNIT);
                    }
                }
                else
                {
                    // Same literal fallbacks as the other policy block when the true-argument info
                    // is null.
                    AutoRecordingStatusSOS.Text = "off";
                    StoragePathSOSTxt.Text = "--";
                    SizeLimitSOSTxt.Text = "none";
                }
            }
            else
            {
                // Outside team control the whole policy panel is hidden, so the details toggle
                // cannot be reached.
                SessionRecordingControlledByTeamGrid.Visibility = System.Windows.Visibility.Collapsed;
            }
        }

        private void IconButton_Click(object sender, RoutedEventArgs e)
        {
            // Toggles the details grid, swapping the arrow icon to match: expanded shows the up
            // arrow, collapsed the down arrow. FindResource throws if the icon key is missing from
            // application resources.
            if (_showSessionRecordingControlledByTeamInfo)
            {
                this.SessionRecordingArrowBtn.Source = Application.Current.FindResource("icon_option_arrow_down") as System.Windows.Media.ImageSource;
                SessionRecordingControlledByTeamInfoGrid.Visibility = System.Windows.Visibility.Collapsed;
                _showSessionRecordingControlledByTeamInfo = false;
            }
            else
            {
                this.SessionRecordingArrowBtn.Source = Application.Current.FindResource("icon_option_arrow_up") as System.Windows.Media.ImageSource;
                SessionRecordingControlledByTeamInfoGrid.Visibility = System.Windows.Visibility.Visible;
                _showSessionRecordingControlledByTeamInfo = true;
            }
        }
        #endregion

        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            // Uses a 16 right margin while the vertical scroll bar is visible and 24 otherwise, so
            // the content narrows the gap by 8 when the bar takes space.
            if (this.scr.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                this.OptionGrid.Margin = new Thickness(0, 0, 16, 0);
            }
            else
            {
                this.OptionGrid.Margin = new Thickness(0, 0, 24, 0);
            }
        }

        private void RemotePrintIcon_Click(object sender, RoutedEventArgs e)
        {
            // Opens the remote-print setup URL through the shell, with exceptions left to
            // propagate.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(Consts.URL_SETUP_REMOTE_PRINT) { UseShellExecute = true });
        }
    }
}
