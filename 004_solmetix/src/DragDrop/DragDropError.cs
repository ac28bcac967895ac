/*
 * Drag-and-drop results: Success is 0, and Unknown, left unnumbered, follows as 9.
 */
namespace solmetix.DragDrop
{
    public enum DragDropError
    {
        Success = 0,
        NullDropCaller = 1,
        NullDragCaller = 2,
        WrongDataInfo = 3,
        EmptyDatatInfo = 4,
        CreateObjFailed = 5,
        NullObj = 6,
        InitComFailed = 7,
        DragCancel = 8,
        Unknown
    }
}
