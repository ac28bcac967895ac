/*
 * Implementers pack their report into a string; dbg defaults to false.
 */
namespace solmetix.Sessions.Kibana
{
    public interface IKibanaReport
    {
        string PackReport(bool dbg = false);
    }
}
