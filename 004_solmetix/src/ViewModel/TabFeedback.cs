/*
 * Describes the feedback tab, which can also be shown as its own window. Its ModelName and
 * ModuleName are both fixed to "TabFeedback", and it has settable properties for the parent
 * window, the background task, the account and the email input box.
 */
using System.Net.NetworkInformation;
using System.Web;
using System.Windows;
using solmetix.Flows;
using solmetix.ViewModel;

namespace solmetix.ViewModel
{
    public class TabFeedback : TabBase, IStandAloneWndModel, ITabContentTask
    {
        public const double WIN_WIDTH = 640.0;
        public const double WIN_HEIGHT = 325.0;
        public string Account { get; set; }
        public solmetix.Main.WaterMarkTextBox txtEmail { get; set; }
        public TabFeedback() : base()
        {
            // ModelName is set when the tab is created, while ModuleName is a fixed override. Both
            // carry the same name.
            ModelName = "TabFeedback";
        }
        public override string ModuleName { get => "TabFeedback"; }
        public bool StandAloneWindow { get; set; }
        public Window ParentWindow { get; set; }
        public BgTask BackgroundTask { get; set; }
    }
}
