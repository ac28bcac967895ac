using System.Windows.Forms.Integration;

namespace solmetix.PageControls
{
    /// <summary>
    /// Hosts a WinForms control (the console window list of PageCommandPrompt, the ElementHost of
    /// WinFormHostOverlay) in a WPF page.
    /// </summary>
    public class WndFormHost : WindowsFormsHost
    {
    }
}
