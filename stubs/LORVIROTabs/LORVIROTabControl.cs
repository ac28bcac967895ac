// Stands in for LORVIROTabs.dll (LORVIROClientTool.LORVIROTabControl, also called
// RASClientTool.RASTabControl): the tab control of the transfer tool's main forms, a tab strip on
// the left whose tabs show their icon and caption written across, not turned on its side.
using System.Drawing;
using System.Windows.Forms;

namespace LORVIROClientTool
{
    public class LORVIROTabControl : TabControl
    {
        public LORVIROTabControl()
        {
            DrawMode = TabDrawMode.OwnerDrawFixed;
        }

        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            TabPage page = TabPages[e.Index];
            Rectangle r = e.Bounds;
            e.Graphics.FillRectangle(e.Index == SelectedIndex ? SystemBrushes.Window : SystemBrushes.Control, r);
            int x = r.Left + 4;
            if (ImageList != null)
            {
                Image image = null;
                if (!string.IsNullOrEmpty(page.ImageKey) && ImageList.Images.ContainsKey(page.ImageKey))
                    image = ImageList.Images[page.ImageKey];
                else if (page.ImageIndex >= 0 && page.ImageIndex < ImageList.Images.Count)
                    image = ImageList.Images[page.ImageIndex];
                if (image != null)
                {
                    e.Graphics.DrawImage(image, x, r.Top + (r.Height - image.Height) / 2);
                    x += image.Width + 4;
                }
            }
            TextRenderer.DrawText(e.Graphics, page.Text, Font, new Rectangle(x, r.Top, r.Right - x, r.Height),
                SystemColors.ControlText, TextFormatFlags.VerticalCenter | TextFormatFlags.WordBreak);
        }
    }
}
