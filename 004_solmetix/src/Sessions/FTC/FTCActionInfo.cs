/*
 * Holds one queued transfer request; FTCTaskMgr.DispatchAction reads SRCPath as the upload source
 * and download destination, and SRSPath the other way round.
 */
namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// FTC任务队列,用于操作空间控件拖动完成任务
    /// </summary>
    public class FTCActionInfo
    {
        public string FileID { get; set; } = "";
        public string FileName { get; set; } = "";
        public string SRSPath { get; set; } = "";
        public string SRCPath { get; set; } = "";
        public FTC_TASK_TYPE TaskType { get; set; }

    }
}
