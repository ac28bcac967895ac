namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// How a file transfer run of FileTransferHelper ended (its TerminateResult); the numbers the
    /// other copy of the helper (root FileTransferHelper.cs) uses.
    /// </summary>
    public enum FTC_TERMINATE_RESULT : uint
    {
        SUCCESS = 1,
        ABORTED = 3,
    }
}
