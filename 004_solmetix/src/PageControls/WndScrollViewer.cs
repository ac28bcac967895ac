/*
 * Scrollable container that turns a transparent hit-test result into client area, so the container
 * itself receives the mouse there instead of passing it on.
 */
namespace solmetix.PageControls;

using System;
using System.Windows.Forms;

public class WndScrollViewer : ScrollableControl
{
    public WndScrollViewer()
    {
    }

    protected override void WndProc(ref Message msg)
    {
        const int WM_NCHITTEST = 0x0084;
        const int HTTRANSPARENT = -1;

        base.WndProc(ref msg);

        if (msg.Msg == WM_NCHITTEST && msg.Result == (IntPtr)HTTRANSPARENT)
        {
            msg.Result = (IntPtr)0x01; // HTCLIENT 0x01
        }
    }
}
