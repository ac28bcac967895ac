namespace solmetix.Iris
{
    public enum SessionId
    {
        /// <summary>
        /// 0 is the only named id, which is also the value of a default SessionId.
        /// </summary>
        V0 = 0,
    }

    /// <summary>
    /// Unknown comes first so that it is what a default-initialised status reads as.
    /// </summary>
    public enum SessionStatus
    {
        Unknown,
        Opened,
        Online,
        Offline,
        Closed,
        /// <summary>
        /// Not in the tree by number: the caller's name after Closed.
        /// </summary>
        Reject,
    }
}
