namespace solmetix.Sessions
{
    /// <summary>
    /// PrintHeader.type of a remote print job. The values cross to the streamer and can't be read
    /// from the tree: the callers' names, in order from 0.
    /// </summary>
    public enum TscPrintType : uint
    {
        TSC_PRINT_TYPE_XPS,
        TSC_PRINT_TYPE_PDF,
    }
}
