namespace inbox.v1.models
{
    /// <summary>
    /// Which messages of the inbox a read-state update covers (its page argument); the number is
    /// not in the tree (the caller's name).
    /// </summary>
    public enum InboxFilterType
    {
        INBOX_FILTER_TYPE_ALL,
    }
}
