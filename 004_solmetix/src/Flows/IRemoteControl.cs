/*
 * A contract for sending control and pen messages, starting video playback, and handling drags in
 * and out.
 */
using System.Windows;
using solmetix.Iris;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public interface IRemoteControl
    {
        /// <summary>
        /// The default display id, uint.MaxValue - 15, evaluates to 4294967280.
        /// </summary>
        void SendControlMsg(ControlMsg msg, uint displayId = uint.MaxValue - 15);
        void SendControlPenMsg(ControlPenMsg msg);

        void InitVideo(IVideoPlay viewModel);

        bool OnDragEnter(string[] files);
        void OnDragLeave();
        bool OnDragDrop(string[] files);
        void OnDragOut();
        DependencyObject DragSource { get; set; }
        bool Remote2RemoteDragging { get; set; }
    }
}
