/*
 * The Account options page shows the logged-in account and the current team. It offers Switch
 * Account and Switch Team actions, which are sent as command strings to the TabOptionConfig view
 * model. The team combo box is shown only when more than one team exists. The Switch Team button
 * appears only after the user picks a team other than the first one reported and that team is not
 * expired.
 */
using System;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using solmetix.Controls;
using solmetix.definitions;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    /// <summary>
    /// OptionAccount.xaml 的互動邏輯
    /// </summary>
    public partial class OptionAccount : UserControl
    {
        /// <summary>
        /// Index of the team first reported by the combo box. A value of -1 means no baseline has
        /// been recorded yet.
        /// </summary>
        private int _currSelectedIdx = -1;
        public OptionAccount( TabOptionConfig dataContext)
        {
            InitializeComponent();
            DataContext = dataContext;
            InitUI();
        }

        private void InitUI()
        {
            if (DataContext is TabOptionConfig toc)
            {
                AccountToggle.TitleText = ((TabOptionConfig)DataContext).LoginAccount;
                // The callback queues UpdateTeamVisibility on this control's Dispatcher, so it
                // runs on the UI thread whichever thread invokes it. The direct call below covers
                // the team list as it stands now.
                toc.InitAccountComboBoxOption(() =>
                {
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, new Action(() => { UpdateTeamVisibility(toc); }));

                });
                UpdateTeamVisibility(toc);
            }
        }

        private void UpdateTeamVisibility(TabOptionConfig toc)
        {
            // A single team, or none, shows plain text instead of a selectable combo box.
            if (toc.TeamsOption.Count > 1)
            {
                TeamNameToggle.Visibility = Visibility.Visible;
                TeamNameToggleText.Visibility = Visibility.Collapsed;
            }
            else
            {
                TeamNameToggle.Visibility = Visibility.Collapsed;
                TeamNameToggleText.Visibility = Visibility.Visible;
            }
        }

        private void ScrollViewer_SCrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (scr.ComputedVerticalScrollBarVisibility == Visibility.Visible)
            {
                AccountGrid.Margin = new Thickness(0, 0, 16, 0);
            }
            else
            {
                AccountGrid.Margin = new Thickness(0, 0, 24, 0);
            }
        }

        private void AccountToggle_Click(object sender, RoutedEventArgs e)
        {
            //send button action event
            string err = String.Format("{0}", "SwitchAccount");
            ((TabOptionConfig)DataContext)?.CommandAction.Execute(err);
        }

        private void SwitchTeamBtn_Click(object sender, RoutedEventArgs e)
        {
            //send button action event
            string err = String.Format("{0}", "SwitchTeam");
            ((TabOptionConfig)DataContext)?.CommandAction.Execute(err);
        }
        private void TeamNameToggle_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is OptionItem item)
            {
                // The first selection event only records the starting index and leaves the button
                // state as it is.
                if(_currSelectedIdx < 0)
                {
                    _currSelectedIdx = item.ComboBoxSelectedValue;
                    return;
                }
                // Example: the baseline is 0 and the user picks 2. The button appears unless team
                // 2 is expired, and picking 0 again hides it.
                if (item.ComboBoxSelectedValue != _currSelectedIdx && !((TabOptionConfig)DataContext).IsTeamExpired( item.ComboBoxSelectedValue))
                {
                    SwitchTeamBtn.IsEnabled = true;
                    SwitchTeamBtn.Visibility = Visibility.Visible;
                }
                else
                {
                    SwitchTeamBtn.IsEnabled = false;
                    SwitchTeamBtn.Visibility = Visibility.Collapsed;
                }
            }
        }

    }
}
