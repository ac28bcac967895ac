using solmetix.Main;

namespace solmetix.ViewModel
{
    /// <summary>
    /// View model of the tab that creates a service desk; txtEmail is its view's email box.
    /// </summary>
    public class TabCreateServiceDesk : TabBase
    {
        public WaterMarkTextBox txtEmail { get; set; }
        public override string ModuleName { get => "TabCreateServiceDesk"; }
    }
}
