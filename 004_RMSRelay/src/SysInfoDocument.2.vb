' Newtonsoft.Json data model for a node's system information document, with JsonProperty
' attributes mapping JSON field names such as node_details and board_id onto the properties.
' Nullable numeric and Boolean properties stay Nothing when a field is absent or null, which keeps
' a missing value distinct from zero or False.
Imports Newtonsoft.Json

Public NotInheritable Class SysInfoDocument
    <JsonProperty("api_version")> Public Property ApiVersion() As String
    <JsonProperty("node")> Public Property Node() As String
    <JsonProperty("node_details")> Public Property NodeDetails() As NodeDetails
    <JsonProperty("tunnels")> Public Property Tunnels() As Tunnels
    ''' <summary>
    ''' Coordinates are nullable, so a node without a position deserializes to Nothing rather than
    ''' 0,0.
    ''' </summary>
    <JsonProperty("lat")> Public Property Lat() As Double?
    <JsonProperty("lon")> Public Property Lon() As Double?
    <JsonProperty("gridsquare")> Public Property GridSquare() As String
    <JsonProperty("meshrf")> Public Property MeshRf() As MeshRf
    <JsonProperty("sysinfo")> Public Property SysInfo() As SystemInfo
    <JsonProperty("interfaces")> Public Property Interfaces() As List(Of NetInterface)
    <JsonProperty("services")> Public Property Services() As List(Of Service)
End Class

Public NotInheritable Class NodeDetails
    <JsonProperty("model")> Public Property Model() As String
    <JsonProperty("description")> Public Property Description() As String
    <JsonProperty("board_id")> Public Property BoardId() As String
    <JsonProperty("firmware_mfg")> Public Property FirmwareMfg() As String
    <JsonProperty("firmware_version")> Public Property FirmwareVersion() As String
    <JsonProperty("mesh_gateway")> Public Property MeshGateway() As Boolean?
    <JsonProperty("mesh_supernode")> Public Property MeshSupernode() As Boolean?
End Class

Public NotInheritable Class Tunnels
    <JsonProperty("active_tunnel_count")> Public Property ActiveTunnelCount() As Integer?
End Class

Public NotInheritable Class MeshRf
    <JsonProperty("status")> Public Property Status() As String
End Class

Public NotInheritable Class SystemInfo
    ''' <summary>
    ''' Uptime and free memory are kept as strings, not parsed into numbers.
    ''' </summary>
    <JsonProperty("uptime")> Public Property Uptime() As String
    ''' <summary>
    ''' One number per load figure; the list is Nothing when the field is missing.
    ''' </summary>
    <JsonProperty("loads")> Public Property Loads() As List(Of Double)
    <JsonProperty("freememory")> Public Property FreeMemory() As String
End Class

Public NotInheritable Class NetInterface
    <JsonProperty("name")> Public Property Name() As String
    <JsonProperty("mac")> Public Property Mac() As String
    <JsonProperty("ip")> Public Property Ip() As String
End Class
