using System;

namespace solmetix.ViewModel
{
    /// <summary>
    /// View model of a recording-playback tab: the window its video is played in.
    /// </summary>
    public class TabRecording : TabBase
    {
        public IntPtr HWndVideo { get; set; } = IntPtr.Zero;
        public override string ModuleName { get => "TabRecording"; }
    }
}
