/*
 * Holds two-step verification state: width and height constants of 420 and 620, the entered
 * SecurityCode and TrustDevice flag, and OnShowRetry and OnCloseWindow callbacks. It has no logic
 * beyond setting ModelName.
 */
using System;
using System.Windows;
using solmetix.Flows;

namespace solmetix.ViewModel
{
    public class TabTwoStepVerification : TabBase, IStandAloneWndModel, ITabContentTask
    {
        public const double WIN_WIDTH = 420;

        public const double WIN_HEIGHT = 620;

        public TabTwoStepVerification() :base()
        {
            ModelName = "TabTwoStepVerification";
        }

        public override string ModuleName => "TabTwoStepVerification";

        #region IStandAloneWndModel

        public bool StandAloneWindow { get; set; }
        public Window ParentWindow { get; set; }
        public BgTask BackgroundTask { get; set; }
        #endregion IStandAloneWndModel

        //UI logic handler
        public Action OnShowRetry { get; set; }

        public Action OnCloseWindow { get; set; }

        public string SecurityCode { get; set; }

        public bool TrustDevice { get; set; }
    }
}
