/*
 * A read callback; `in` makes the array reference read-only, but its bytes stay writable.
 */
namespace solmetix.DragDrop
{
    public delegate int StreamWrapperReadDelegate(int FileIndex, in byte[] data, int size);
}
