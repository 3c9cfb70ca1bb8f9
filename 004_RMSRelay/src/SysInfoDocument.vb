Imports Newtonsoft.Json

''' <summary>
''' Maps the status JSON that a node publishes onto typed classes through Newtonsoft.Json. Each
''' JsonProperty attribute names the JSON key for its property. Nested JSON objects become
''' NodeDetails, Tunnels, MeshRf and SystemInfo, and JSON arrays become lists of NetInterface and
''' Service. Nullable numbers and Booleans stay Nothing when their key is missing or null, so an
''' absent value can be told apart from zero or false. ParseSysinfoJson rewrites the quoted "0"/"1"
''' gateway and supernode flags into JSON booleans before deserializing, and afterwards fills in any
''' missing section with an empty object.
''' </summary>
Public NotInheritable Class SysInfoDocument
    <JsonProperty("api_version")>
    Public Property ApiVersion As String

    <JsonProperty("node")>
    Public Property Node As String

    <JsonProperty("node_details")>
    Public Property NodeDetails As NodeDetails

    <JsonProperty("tunnels")>
    Public Property Tunnels As Tunnels

    ''' <summary>
    ''' Lat and Lon are nullable, so a node without coordinates reads as Nothing instead of 0,0.
    ''' </summary>
    <JsonProperty("lat")>
    Public Property Lat As Double?

    <JsonProperty("lon")>
    Public Property Lon As Double?

    <JsonProperty("gridsquare")>
    Public Property GridSquare As String

    <JsonProperty("meshrf")>
    Public Property MeshRf As MeshRf

    <JsonProperty("sysinfo")>
    Public Property SysInfo As SystemInfo

    <JsonProperty("interfaces")>
    Public Property Interfaces As List(Of NetInterface)

    <JsonProperty("services")>
    Public Property Services As List(Of Service)
End Class

Public NotInheritable Class NodeDetails
    <JsonProperty("model")>
    Public Property Model As String

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("board_id")>
    Public Property BoardId As String

    <JsonProperty("firmware_mfg")>
    Public Property FirmwareMfg As String

    <JsonProperty("firmware_version")>
    Public Property FirmwareVersion As String

    ''' <summary>
    ''' These flags receive true/false only after ParseSysinfoJson rewrites the quoted "0"/"1" text,
    ''' and they stay Nothing when the key is absent.
    ''' </summary>
    <JsonProperty("mesh_gateway")>
    Public Property MeshGateway As Boolean?

    <JsonProperty("mesh_supernode")>
    Public Property MeshSupernode As Boolean?
End Class

Public NotInheritable Class Tunnels
    <JsonProperty("active_tunnel_count")>
    Public Property ActiveTunnelCount As Integer?
End Class

Public NotInheritable Class MeshRf
    <JsonProperty("status")>
    Public Property Status As String
End Class

Public NotInheritable Class SystemInfo
    ''' <summary>
    ''' Uptime and FreeMemory are kept as the text the node sends and are not parsed into numbers.
    ''' </summary>
    <JsonProperty("uptime")>
    Public Property Uptime As String

    ''' <summary>
    ''' Loads is replaced by an empty list only when the whole sysinfo object is missing, not when
    ''' only this key is missing.
    ''' </summary>
    <JsonProperty("loads")>
    Public Property Loads As List(Of Double)

    <JsonProperty("freememory")>
    Public Property FreeMemory As String
End Class

Public NotInheritable Class NetInterface
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("mac")>
    Public Property Mac As String

    ''' <summary>
    ''' Ip may be empty or blank, and NetworkInterfaceWithIP skips those interfaces.
    ''' </summary>
    <JsonProperty("ip")>
    Public Property Ip As String
End Class

Public NotInheritable Class Service
    ''' <summary>
    ''' ServicesWithTag searches this Name.
    ''' </summary>
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("ip")>
    Public Property Ip As String

    <JsonProperty("link")>
    Public Property Link As String

    <JsonProperty("protocol")>
    Public Property Protocol As String
End Class
