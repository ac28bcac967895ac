// Stands in for the ChromeTabs WPF library (not served by NuGet): ChromeTabs.Utilities.MouseUtilities,
// of which solmetix calls only GetDoubleClickTime (the system's double-click interval in ms).
using System.Runtime.InteropServices;

namespace ChromeTabs.Utilities
{
    public static class MouseUtilities
    {
        [DllImport("user32.dll")]
        public static extern uint GetDoubleClickTime();
    }
}
