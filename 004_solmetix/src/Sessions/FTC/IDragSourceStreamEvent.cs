/*
 * Callbacks a drag-source stream uses for size, end and session state.
 */
namespace solmetix.Sessions.FTC
{
    public interface IDragSourceStreamEvent
    {
        long OnDragSourceStreamGetSize();
        void OnDragSourceStreamEnd(string FileId);
        bool IsDragSourceSessionEnd();
    }
}
