/*
 * Counting up from Aborted = -2 gives Failed -1, Unknown 0, Success 1 and Updated 2.
 */
namespace solmetix.Cloud
{
    public enum CloudServerReturnCode
    {
        Aborted = -2, Failed, Unknown, Success, Updated
    }
}
