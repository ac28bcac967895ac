namespace solmetix.DragDrop
{
    /// <summary>
    /// operation after getting data from stream wrapper
    /// </summary>
    public enum DataObjectOpType
    {
        /// <summary>
        /// CopyPaste is 0 and DragDrop is 1.
        /// </summary>
        CopyPaste,
        DragDrop
    }
}
