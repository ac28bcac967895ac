/*
 * Key and button bits for drag-and-drop that combine; Shift with the left button makes 5.
 */
using System;

namespace solmetix.DragDrop
{
    [Flags]
    public enum DragDropKeyStates
    {
        None = 0,
        LeftMouseButton = 1,
        RightMouseButton = 2,
        ShiftKey = 4,
        ControlKey = 8,
        MiddleMouseButton = 16,
        AltKey = 32,
    };
}
