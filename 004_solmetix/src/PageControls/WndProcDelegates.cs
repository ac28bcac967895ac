/*
 * Delegate shapes for window message hooks. The first matches WPF's HwndSourceHook signature, and
 * the other two take a Windows Forms Message by reference.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Windows.Threading;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    public delegate IntPtr WndProcDelegate(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled);
    public delegate void WndProcMsgDelegate(ref Message m);
    public delegate bool PreProceMsgDelegate(ref Message m);
}
