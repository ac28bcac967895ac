/*
 * Delegates for releasing and for fetching file content by index and file descriptor.
 */
namespace solmetix.DragDrop
{
    public delegate void ReleaseContentFileDelegate(int index, DataObjectEx.FILEDESCRIPTOR item);
    public delegate object GetFileContentDelegate(int index, DataObjectEx.FILEDESCRIPTOR item, string FileFullPath, DataObjectOpType opType);
}
