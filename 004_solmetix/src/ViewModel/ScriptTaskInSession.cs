/*
 * Plain data holder for a script task running in a session, with no validation; Dump renders each
 * field as a labelled line joined by newlines.
 */
namespace solmetix.ViewModel
{
    public class ScriptTaskInSession
    {
        public int EmmId { get; set; }
        public int TaskId { get; set; }
        public string TaskName { get; set; }
        public string NextStepUrl { get; set; }
        public string SrsUuid { get; set; }
        public int SocketId { get; set; }
        public string Dump()
        {
            return $"EMM ID:{EmmId}\nTask ID:{TaskId}\nName:{TaskName}\nUrl:{NextStepUrl}\nSRS:{SrsUuid}\nSocket:{SocketId}";
        }
        public ScriptTaskInSession()
        {
        }
    }
}
