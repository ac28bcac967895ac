/*
 * Builds the optimization options panel around the TabOptionConfig passed to the constructor. The
 * constructor sets that object as the DataContext before InitUI and InitStringList, because both
 * read it back from there. InitUI shows or hides the network grid based on team premium-relay
 * support or a policy flag. It also fills titles and descriptions from resources, cut at their
 * placeholders, and sets options on the view model. InitStringList gives the view model a map from
 * controls to string keys. Link clicks open in the shell, and scrolling adjusts the right margin.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using common.Utilities;
using solmetix.Common;
using solmetix.ViewModel;
using solmetix.definitions;
using System.Collections.Generic;
using solmetix.Properties;

namespace solmetix.PageControls
{
    /// <summary>
    /// OptionOptimization.xaml 的交互逻辑
    /// </summary>
    public partial class OptionOptimization : System.Windows.Controls.UserControl
    {
        public OptionOptimization(TabOptionConfig dataContext)
        {
            this.InitializeComponent();
            // InitStringList casts DataContext directly, so it must hold a TabOptionConfig before
            // the two calls below.
            this.DataContext = dataContext;
            InitUI();
            InitStringList();
        }

        public void InitUI()
        {
            // The do/while(false) lets the null check below skip all remaining setup with a single
            // break.
            do
            {
                bool bTeamPremiumRelay = false;

                TabOptionConfig tcOptionConfig = this.DataContext as TabOptionConfig;
                if (tcOptionConfig == null) break;

                // Either premium-relay variant (isSrsSOS true or false) is enough. The ?. with ==
                // true treats missing TeamFeaturesInfo as unsupported.
                if(tcOptionConfig.SessionData.TeamFeaturesInfo?.IsSupportPremiumRelay(TeamTypeCode.Max, isSrsSOS:true) == true ||
                    tcOptionConfig.SessionData.TeamFeaturesInfo?.IsSupportPremiumRelay(TeamTypeCode.Max, isSrsSOS: false) == true)
                {
                    bTeamPremiumRelay = true;
                }

                // The policy flag is checked only when the team check failed, and a null PolicySrc
                // counts as false.
                if (!bTeamPremiumRelay && 
                    tcOptionConfig.SessionData.PolicySrc?.WaterfallControl.PerformanceRelay.Feature == true)
                {
                    bTeamPremiumRelay = true;
                }

                // The 16-unit right margin leaves a gap beside the visible network grid. When the
                // grid is collapsed, the margin is zero.
                if (bTeamPremiumRelay)
                {
                    NetworkGCPGrid.Visibility = Visibility.Visible;
                    PerformanceOptionGrid.Margin = new Thickness(0, 0, 16, 0);
                }
                else
                {
                    NetworkGCPGrid.Visibility = Visibility.Collapsed;
                    PerformanceOptionGrid.Margin = new Thickness(0, 0, 0, 0);
                }

                // UI QUIC 모음

                // QUIC Accodian UI
                QuicTitle.Inlines.Clear();
                QuicTitle.Inlines.Add(Properties.Resources.IDS_CONNECTION_TYPE_QUIC);
                QuicLearnMoreLink.NavigateUri = new Uri(Consts.URL_PERFORMANCE_QUIC_LEARN_MORE_STB);

                PerformanceQUICToggle.TitleText = Properties.Resources.IDS_OPTION_ENABLE_QUIC_UNATTENDED;
                PerformanceQUICDes.Inlines.Clear();
                PerformanceQUICDes.Inlines.Add(Properties.Resources.IDS_OPTION_ENABLE_QUIC_UNATTENDED_DESC);

                PerformanceOptionLearnMoreLink.NavigateUri = new Uri(Consts.URL_PERFORMANCE_OPTIONS_LEARN_MORE_STB);
                PerformanceOptionToggle.ImageURI = new Uri(Consts.URL_PERFORMANCE_OPTIONS_LEARN_MORE_STB);
                PerformanceOptionToggle.TitleText = ((TabOptionConfig)this.DataContext).H265Support;
                // Split keeps only the text before the "({0})" placeholder, so "A ({0}) B" gives
                // "A ". Split always returns at least one element, so a string without the
                // placeholder is used whole.
                string[] titleString = Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_OPTIONS.Split("({0})");
                if (titleString != null && titleString.Length > 0)
                {
                    PerformanceOptionTitle.Inlines.Clear();
                    PerformanceOptionTitle.Inlines.Add(titleString[0]);
                }

                splitString(PerformanceOptionDes, Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_H265_DESC);
                
                splitString(PerformanceQUICSOSDes, Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS_DESC);

                tcOptionConfig.InitAdvancedComboBoxOption();

                // Video Profile Quality (FPS)
                if (tcOptionConfig.IsSupportVideoProfile() == false)
                {
                    PerformanceQualityToggle.Visibility = Visibility.Collapsed;
                }
                else
                {
                    PerformanceQualityToggle.Visibility = Visibility.Visible;
                }
                
                // disable hw acceleration default icon view uri setting.
                HwAccelerationToggle.ImageURI = new Uri(Consts.URL_DISABLE_HARDWARE_ACCELERATION_LEARN_MORE);

                // Legacy mode is enabled when either the normal or the SOS legacy flag is set.
                tcOptionConfig.EnablePerformanceOptionLegacyMode = tcOptionConfig.PerformanceOptionLegacyMode || tcOptionConfig.PerformanceOptionLegacyModeSOS;
            } while (false);

        }

        private void InitStringList()
        {
            // Most values are resource key names rather than resolved text. The option toggle
            // instead takes H265SupportForSearch from the view model.
            var stringList = new Dictionary<DependencyObject, string>
            {
                [PerformanceOptionTitle] = "IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_OPTIONS",
                [PerformanceOptionToggle] = ((TabOptionConfig)this.DataContext).H265SupportForSearch,
                [PerformanceOptionDes] = "IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_H265_DESC",
                [PerformanceFPSToggle] = "IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS",
                [PerformanceQualityToggle] = "IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS_DESC",
                [PerformanceQUICSOSToggle] = "IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS",
                [PerformanceQUICSOSDes] = "IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS_DESC",

                [NetworkOptimizeToggle] = "IDS_OPTIONS_OPTIMIZE_NETWORK",
                [NetworkOptimizeDes] = "IDS_OPTIONS_OPTIMIZE_NETWORK_HINT",
                [OptimizationTitle] = "IDS_OPTIONS_OPTIMIZATION",
                [NetworkGCPToggle] = "IDS_OPTIMIZATION_NETWORK_GCP",
            };
            ((TabOptionConfig)this.DataContext).OptionOptimizationString = stringList;
        }

        /// <summary>
        /// Opens the clicked URI through the shell's default handler instead of letting the control
        /// navigate. Handled is set on both paths, so a failed launch is swallowed silently.
        /// </summary>
        private void Link_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs args)
        {
            try
            {
                System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo(args.Uri.ToString());
                startInfo.UseShellExecute = true;
                // FileName is replaced with the absolute form of the URI after construction.
                startInfo.FileName = args.Uri.AbsoluteUri;
                Process.Start(startInfo);
                args.Handled = true;
            }
            catch (Exception)
            {
                args.Handled = true;
            }
        }

        /// <summary>
        /// Same trimming as the title, but the separator is "{0}" without parentheses: "A {0} B"
        /// gives "A ".
        /// </summary>
        private void splitString(TextBlock txtBlock, string str)
        {
            string[] textString = str.Split("{0}");
            if (textString != null && textString.Length > 0)
            {
                txtBlock.Inlines.Clear();
                txtBlock.Inlines.Add(textString[0]);
            }
        }

        /// <summary>
        /// When the vertical scrollbar is visible, the right margin shrinks from 24 to 16.
        /// </summary>
        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (scr.ComputedVerticalScrollBarVisibility == Visibility.Visible)
            {
                OptionGrid.Margin = new Thickness(0,0,16,0);
            }
            else
            {
                OptionGrid.Margin = new Thickness(0, 0, 24, 0);
            }
        }

    }
}
