// Replacement for the WinlinkServiceClasses records the relay program uses, written for this
// project: plain data classes with the fields the program reads and writes.

namespace WinlinkServiceClasses
{
    public enum EventType
    {
        RadioOnly,
        Outbound,
    }

    // A message that went out over radio only, reported to the server by WinlinkInterop.TrafficAdd.
    public class TrafficAdd
    {
        public string MessageId = "";
        public string Mime = "";
    }

    // One service of a mesh node (DialogUpdateMeshNodes, DialogPoSyncStation).
    public class MeshNodeEntry
    {
        public string ServiceName = "";
        public string ServiceLink = "";
        public string ip = "";
        public string port = "";
        public string DisplayName = "";
    }

    public class AccountGatewayAccessGetResponse
    {
        public bool GatewayAccess;
    }
}
