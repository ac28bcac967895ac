/*
 * Callbacks through which a remote USB socket passes on received commands, device data and its
 * connection event.
 */
using System.Text.Json.Nodes;
using solmetix.Iris;

namespace solmetix.Communication
{
    public interface IRemoteUsbSocketListener
    {
        void OnRecvV3RemoteUsbCommand(JsonNode jNode);
        void OnRecvV3RemoteUsbDeviceData(FTCInfo info);
        void OnV3RemoteUsbConnected();
    }
}
