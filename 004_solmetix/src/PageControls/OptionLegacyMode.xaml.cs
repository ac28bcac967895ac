/*
 * A legacy-mode options page that sets the TabOptionConfig as its DataContext in the constructor
 * and then asks it to initialise the render option. It sets the learn-more links, trims two
 * descriptions, and navigates back when the back arrow is clicked.
 */
using System;
using System.Media;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.TextFormatting;
using System.Windows.Navigation;
using common.Utilities;
using solmetix.Controls;
using solmetix.Iris;
using solmetix.PageControls;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    public partial class OptionLegacyMode : System.Windows.Controls.UserControl
    {
        public OptionLegacyMode(TabOptionConfig dataContext)
        {
            InitializeComponent();
            this.DataContext = dataContext;
            InitUI();
        }

        #region - functions -

        /// <summary>
        /// Casts DataContext, so it relies on the assignment in the constructor having happened
        /// first.
        /// </summary>
        public void InitUI()
        {
            ((TabOptionConfig)this.DataContext).InitLegacyModeRenderOption();
            RenderOptionToggle.ImageURI = new Uri(solmetix.definitions.Consts.URL_VIDEO_RENDERING_LEARN_MORE);
            HardwareAccelerationToggle.ImageURI = new Uri(solmetix.definitions.Consts.URL_HARDWARE_ACCELERATION_LEARN_MORE);
            splitString(RenderOptionDesc, Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_RENDERING_DESC);
            splitString(HardwareAccelerationDes, Properties.Resources.IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION_DESC);
        }

        /// <summary>
        /// Shows only the part of the string before the first "{0}".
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

        private void LegacyModeBackArrowBtn_Click(object sender, RoutedEventArgs e)
        {
            // Requires the page to be hosted where WPF provides a NavigationService, such as a
            // Frame. Otherwise GetNavigationService returns null.
            NavigationService.GetNavigationService(this).GoBack();
        }
        #endregion
    }
}
