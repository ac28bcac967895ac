/*
 * A delegate for a mouse-move handler that receives raw wParam and lParam values.
 */
using System;

namespace solmetix.Controls
{
    public delegate void DelgateMouseMove(IntPtr wParam, IntPtr lParam);
}
