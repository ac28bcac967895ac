/*
 * Callback reporting an int result, a uint status and a URL string.
 */
namespace solmetix.Cloud
{
    public interface ICloudServerListener
    {
        void OnUpdateInfraGenResult(int result, uint infraGenStatus, string url);
    }
}
