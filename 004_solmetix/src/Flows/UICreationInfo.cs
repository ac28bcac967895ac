/*
 * Carries the parameters for creating a UI element: template id, name, parent key, attached window
 * handle and new-window placement, with empty or false defaults.
 */
using System;
using System.Windows;

namespace solmetix.Flows
{
    public class UICreationInfo
    {
        public int TemplateId { get; set; }
        public string Name { get; set; }
        public string ParentUIKey { get; set; } = string.Empty;
        public IntPtr hWndAttached { get; set; } = IntPtr.Zero;
        public bool ToNewWindow { get; set; } = false;
        public bool NextToSelectedTab { get; set; } = false;
        public Rect RectNewWindow { get; set; } = Rect.Empty;
    }
}
