// Stands in for Microsoft.VisualBasic.Compatibility.VB6.DirListBox (the VB6 compatibility
// library, not to be had under Mono): the folders of one path, its parents above it and its
// subfolders below; double-clicking one opens it, and every change of Path raises Change.
using System;
using System.IO;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
    public class DirListBox : ListBox
    {
        string path = "";

        public event EventHandler Change;

        // Setting a missing folder raises "Path not found"; a bare drive such as "C:" goes to
        // that drive's current folder, as in VB6.
        public string Path
        {
            get { return path; }
            set
            {
                string full = System.IO.Path.GetFullPath(value.Replace('\\', System.IO.Path.DirectorySeparatorChar));
                if (!Directory.Exists(full))
                    throw new DirectoryNotFoundException("Path not found: " + value);
                if (full.Length > 1 && full != System.IO.Path.GetPathRoot(full))
                    full = full.TrimEnd(System.IO.Path.DirectorySeparatorChar);
                bool changed = !string.Equals(full, path, StringComparison.OrdinalIgnoreCase);
                path = full;
                Fill();
                if (changed && Change != null)
                    Change(this, EventArgs.Empty);
            }
        }

        void Fill()
        {
            BeginUpdate();
            Items.Clear();
            for (DirectoryInfo d = new DirectoryInfo(path); d != null; d = d.Parent)
                Items.Insert(0, d.FullName);
            int current = Items.Count - 1;
            try
            {
                string[] subs = Directory.GetDirectories(path);
                Array.Sort(subs, StringComparer.OrdinalIgnoreCase);
                Items.AddRange(subs);
            }
            catch (UnauthorizedAccessException)
            {
            }
            SelectedIndex = current;
            EndUpdate();
        }

        protected override void OnDoubleClick(EventArgs e)
        {
            base.OnDoubleClick(e);
            if (SelectedItem != null)
                Path = (string)SelectedItem;
        }
    }
}
