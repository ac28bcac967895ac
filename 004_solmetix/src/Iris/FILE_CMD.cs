/*
 * Two status lists: the lParam values numbered 0 to 5 and the wParam values numbered 0 to 1.
 */
namespace solmetix.Iris
{
    public enum FileStatusLParam
    {
        NotSupport = 0,
        Enable,
        Disable,
        DisableMeeting,
        WaitHB,
        Prelogin
    };
    public enum FileStatusWParam
    {
        DataChannel = 0,
        DeviceChange     //CFileManageDlgからGUIメッセージを処理する時、接続状態が変わった
    };
}
