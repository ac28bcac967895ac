/*
 * The Advanced options page builds the description text for USB device redirection and diagnostics
 * by splitting resource strings at a "{0}" placeholder. It tells the view model whether the USB
 * service is running, and registers which controls use which resource keys. A button click starts
 * driver installation through the view model's command. Hyperlinks in text blocks are opened with
 * the system shell.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using solmetix.ViewModel;
using solmetix.Utilities;
using solmetix.definitions;
using System.Windows.Navigation;
using System.Windows.Documents;
using common.Utilities;
using System.Diagnostics;
using System.Resources;
using solmetix.RemoteUsb;

namespace solmetix.PageControls
{
    /// <summary>
    /// OptionAdvanced.xaml 的互動邏輯
    /// </summary>
    public partial class OptionAdvanced : UserControl
    {
        public OptionAdvanced(TabOptionConfig dataContext)
        {
            InitializeComponent();
            DataContext = dataContext;
            InitUI();
            // This runs after InitUI because it also writes into the view model held in
            // DataContext.
            InitStringList();
        }

        public void InitUI()
        {
            //temporary solution, use the link
            DeviceRedirectionToggle.ImageURI = new Uri(Consts.URL_SETUP_REMOTE_USB);
            // Example: a description "Install {0} now" becomes the text "Install ", then the
            // highlighted resource string, then " now". Without a second part, nothing follows the
            // highlight.
            var str = UtilExtensions.Split(Properties.Resources.IDS_USB_REDIRECTOR_SETUP_DESC, "{0}");
            DevRedirectionDesc.Inlines.Clear();
            DevRedirectionDesc.Inlines.Add((str[0]));
            DevRedirectionDesc.Inlines.Add(Properties.Resources.IDS_USB_REDIRECTOR_SETUP_DESC_HL);
            if (str.Length > 1)
            {
                DevRedirectionDesc.Inlines.Add((str[1]));
            }

            DiagToggle.ImageURI = new Uri(Consts.URL_DIAGNOSTIC_TOOL_LEARN_MORE);
            // Diagnostics text keeps only the text around the placeholder and inserts nothing in
            // its place.
            splitString(DiagDes, Properties.Resources.IDS_OPTIONS_ADVANCED_DESC_DIAGNOSTICS);

            // Passes the running state of the USB service to the view model so it can set up the
            // redirection button.
            if (RemoteUsbAutoRedirectHelper.IsUsbServiceRunning())
            {
                ((TabOptionConfig)DataContext).UpdateDeviceRedirectionButtonUI(true);
            }
            else
            {
                ((TabOptionConfig)DataContext).UpdateDeviceRedirectionButtonUI(false);
            }

        }
        private void InitStringList()
        {
            // Maps each control to the name of its resource string, not to the text itself, and
            // hands the map to the view model.
            Dictionary<System.Windows.DependencyObject, String> OptionAdvancedString = new Dictionary<System.Windows.DependencyObject, string>
            {
                { FIPSToggle, "IDS_OPTIONS_FIPS" },
                { FIPSDes, "IDS_OPTIONS_FIPS_DESC" },

                { DeviceRedirectionToggle, "IDS_MSG_USB_STUB_REQUIRE_TTL_SERVICE"},
                { DevRedirectionDesc, "IDS_USB_REDIRECTOR_SETUP_DESC"},
            };
            ((TabOptionConfig)DataContext).OptionAdvancedString = OptionAdvancedString;
        }

        private void Link_RequestNavigate(object sender, RequestNavigateEventArgs args)
        {
            try
            {
                // Uses the shell to open the absolute URI. Handled is set whether or not the
                // launch throws, so a failure is swallowed and the event goes no further.
                Process.Start(new ProcessStartInfo(args.Uri.ToString())
                {
                    FileName = args.Uri.AbsoluteUri,
                    UseShellExecute = true
                });
                args.Handled = true;
            }
            catch (System.Exception)
            {
                args.Handled = true;
            }
        }
        private void TextBlockWithHyperLink(TextBlock txtBlock, String desc, String linkDesc, String uri)
        {
            // With a placeholder, the text before it, then the link, then any text after it are
            // added in that order. An empty split result turns the whole description into the
            // link.
            var str = UtilExtensions.Split(desc, "{0}");
            if (str.Length > 0)
            {
                Hyperlink hyperlink = new Hyperlink(new Run(linkDesc))
                { NavigateUri = new Uri(uri) };
                Run run1 = new Run(str[0]);

                hyperlink.RequestNavigate += new RequestNavigateEventHandler(Link_RequestNavigate);

                txtBlock.Inlines.Clear();
                txtBlock.Inlines.Add(run1);
                txtBlock.Inlines.Add(hyperlink);

                if (str.Length > 1)
                {
                    Run run2 = new Run(str[1]);
                    txtBlock.Inlines.Add(run2);
                }
            }
            else
            {
                Hyperlink hyperlink = new Hyperlink(new Run(desc))
                { NavigateUri = new Uri(uri) };

                hyperlink.RequestNavigate += new RequestNavigateEventHandler(Link_RequestNavigate);

                txtBlock.Inlines.Clear();
                txtBlock.Inlines.Add(hyperlink);
            }
        }

        private void DevRedirectionBtn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            ((TabOptionConfig)DataContext).DevRedirectionBtnEnable=false;
            ((TabOptionConfig)DataContext).LoadingAnimationVM.IsShowControl = true;
            ((TabOptionConfig)DataContext).CommandAction.Execute("InstallDeviceRedirectionDriver");
        }

        private void splitString(TextBlock txtBlock, String str)
        {
            var strSplit = UtilExtensions.Split(str, "{0}");
            // Only the first two pieces are kept. If the split result is empty, the text block
            // keeps its current content.
            if (strSplit.Length > 0)
            {
                txtBlock.Inlines.Clear();
                txtBlock.Inlines.Add(strSplit[0]);
                if (strSplit.Length > 1)
                {
                    txtBlock.Inlines.Add(strSplit[1]);
                }
            }
        }

        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            // Uses a right margin of 16 when the vertical scrollbar shows and 24 when it is
            // hidden.
            if (scr.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                OptionGrid.Margin = new System.Windows.Thickness(0, 0, 16, 0);
            }
            else
            {
                OptionGrid.Margin = new System.Windows.Thickness(0, 0, 24, 0);
            }
        }
    }
}
