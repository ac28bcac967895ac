// Stands in for Microsoft.VisualBasic.Compatibility.VB6.DriveListBox (the VB6 compatibility
// library, not to be had under Mono): a drop-down list of this machine's drives.
using System;
using System.IO;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
    public class DriveListBox : ComboBox
    {
        public DriveListBox()
        {
            DropDownStyle = ComboBoxStyle.DropDownList;
            foreach (DriveInfo d in DriveInfo.GetDrives())
                if (d.IsReady)
                    Items.Add(DriveName(d.Name));
        }

        // "C:" for C:\ as VB6 gives it; "/" or "/mnt/x" where drives are mount points.
        static string DriveName(string root)
        {
            return root.Length > 1 ? root.TrimEnd('\\', '/') : root;
        }

        // Reads the selected drive; setting it to a drive or to any path on it selects that
        // drive, and a drive that is not listed raises "Device unavailable".
        public string Drive
        {
            get { return SelectedItem as string; }
            set
            {
                string full = Path.GetFullPath(value.Replace('\\', Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar);
                string best = null;
                foreach (string name in Items)
                {
                    string root = name.EndsWith(":") ? name + Path.DirectorySeparatorChar : name;
                    if (full.StartsWith(root, StringComparison.OrdinalIgnoreCase) && (best == null || name.Length > best.Length)
                        && (root.EndsWith(Path.DirectorySeparatorChar.ToString()) || full.Length == root.Length || full[root.Length] == Path.DirectorySeparatorChar))
                        best = name;
                }
                if (best == null)
                    throw new IOException("Device unavailable");
                SelectedItem = best;
            }
        }
    }
}
