/*
 * WinForms button that shows its state through the image list index, mapping Normal, Hover and
 * Active to indices 0, 1 and 2 as the mouse enters, leaves, presses and releases.
 */
namespace solmetix.PageControls;

using System;
using System.Windows.Forms;

public class WndButton : Button
{
    public WndButton()
    {
        MouseEnter += OnMouseEnter;
        MouseLeave += OnMouseLeave; 
        MouseDown += OnMouseDown;
        MouseUp += OnMouseUp;
    }

    private void OnMouseUp(object sender, MouseEventArgs args)
    {
        // On release, the hover image comes back only if the pointer is still over the button;
        // releasing outside shows Normal.
        ButtonState state = ClientRectangle.Contains(args.Location) ? ButtonState.Hover : ButtonState.Normal;
        this.ImageIndex = (int)state;
    }

    private void OnMouseEnter(object sender, EventArgs args)
    {
        ButtonState state = ButtonState.Hover;
        this.ImageIndex = (int)state;
    }

    private void OnMouseLeave(object sender, EventArgs args)
    {
        ButtonState state = ButtonState.Normal;
        this.ImageIndex = (int)state;
    }

    private void OnMouseDown(object sender, MouseEventArgs args)
    {
        ButtonState state = ButtonState.Active;
        this.ImageIndex = (int)state;
    }

    public enum ButtonState
    {
        /// <summary>
        /// Values are used as ImageIndex, so the image list order must match; Disabled is 3 and
        /// none of these handlers set it.
        /// </summary>
        Normal = 0,
        Hover,
        Active,
        Disabled
    }
}
