/*
 * ListView that lets callers hook message handling, throttles paint messages, suppresses
 * background erasing and can hide the mouse cursor while it is over the list. WndProcHook sees
 * every message before the throttle. PreWndProcHook replaces the base pre-processing for every
 * message except paint and erase-background.
 */
namespace solmetix.PageControls;

using System.Windows.Forms;
using solmetix.Utilities;

public class WndListControl : ListView
{
    public WndProcMsgDelegate? WndProcHook;
    public PreProceMsgDelegate? PreWndProcHook;

    /// <summary>
    /// Read through TimeMs and reset whenever a paint message is let through.
    /// </summary>
    private PerformanceCounter _paintTimeCounter = new();

    private bool _cursorHidden;

    public WndListControl()
    {
        FullRowSelect = false;
        MultiSelect = false;
    }

    public bool HideCursor { get; set; }

    public override bool PreProcessMessage(ref Message msg)
    {
        // Paint and erase-background (0x14) messages are reported as not pre-processed and never
        // reach PreWndProcHook.
        if (msg.Msg == 0x0F) // WM_PAINT
        {
            return false;
        }

        if (msg.Msg == 0x14)
        {
            //ErasedBackground
            return false;
        }

        if (PreWndProcHook != null)
        {
            return PreWndProcHook(ref msg);
        }

        return base.PreProcessMessage(ref msg);
    }

    protected override void WndProc(ref Message m)
    {
        // The hook cannot cancel the message, but it receives m by reference and may change it
        // before the checks below.
        WndProcHook?.Invoke(ref m);

        if (m.Msg == 0xF) // WM_PAINT
        {
            // A paint that arrives while TimeMs is below 1000 is dropped without reaching the base
            // control.
            if (_paintTimeCounter.TimeMs < 1000)
            {
                return;
            }

            _paintTimeCounter.Reset();
        }

        // 0x14 never reaches the base control, so the background is not erased before painting.
        if (m.Msg == 0x14)
        {
            return;
        }

        base.WndProc(ref m);
    }

    protected override void OnMouseEnter(System.EventArgs args)
    {
        base.OnMouseEnter(args);
        // The cursor is hidden only when HideCursor is set, and shown again on leave only if it was hidden.
        if (HideCursor && !_cursorHidden)
        {
            Cursor.Hide();
            _cursorHidden = true;
        }
    }

    protected override void OnMouseLeave(System.EventArgs args)
    {
        base.OnMouseLeave(args);
        if (_cursorHidden)
        {
            Cursor.Show();
            _cursorHidden = false;
        }
    }
}
