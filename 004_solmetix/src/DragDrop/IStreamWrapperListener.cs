/*
 * A callback that reports a stream for a file id finishing or failing.
 */
namespace solmetix.DragDrop
{
    public interface IStreamWrapperListener
    {
        void OnStreamFinish(string FileId);
        void OnStreamError(string FileId);
    }
}
