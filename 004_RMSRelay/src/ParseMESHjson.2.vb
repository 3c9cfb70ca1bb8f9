' Parses sysinfo JSON text into a SysInfoDocument. First it rewrites quoted "0"/"1" values of
' mesh_gateway and mesh_supernode as JSON booleans, then deserializes with Json.NET. It then fills
' any missing interface, service, system-info, node-detail, tunnel and RF section with an empty
' object or list, so callers can read those sections without null checks. On failure it returns
' Nothing and keeps the message for LastError.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public NotInheritable Class Service
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("ip")>
    Public Property Ip As String

    <JsonProperty("link")>
    Public Property Link As String

    <JsonProperty("protocol")>
    Public Property Protocol As String
End Class

Public Class ParseMESHjson
    Private strLastError As String
    Public Function ParseSysinfoJson(ByVal strJson As String) As SysInfoDocument
        ' Cleared first so LastError describes only the most recent call.
        strLastError = ""

        'There are some irregularities between ARDOP & SCS.  ARDOP uses false/true while SCS uses 0/1 and the string "true"
        'Just change them all to true/false so that the boolean results are not dependent on the service that provided them.
        strJson = strJson.Replace("""mesh_gateway"": ""0""", """mesh_gateway"": false")
        ' Matches need exactly one space after the colon, so "mesh_gateway":"1" with no space
        ' stays a string.
        strJson = strJson.Replace("""mesh_gateway"": ""1""", """mesh_gateway"": true")
        strJson = strJson.Replace("""mesh_supernode"": ""0""", """mesh_supernode"": false")
        strJson = strJson.Replace("""mesh_supernode"": ""1""", """mesh_supernode"": true")

        Try
            Dim sysInfoDoc As SysInfoDocument = JsonConvert.DeserializeObject(Of SysInfoDocument)(strJson)
            If sysInfoDoc.Interfaces Is Nothing Then
                sysInfoDoc.Interfaces = New List(Of NetInterface)
            End If
            If sysInfoDoc.Services Is Nothing Then
                sysInfoDoc.Services = New List(Of Service)
            End If
            If sysInfoDoc.SysInfo Is Nothing Then
                sysInfoDoc.SysInfo = New RMS_Relay.SystemInfo
                ' Loads gets an empty list only when the whole SysInfo section was absent; a
                ' SysInfo that is present is not touched here.
                sysInfoDoc.SysInfo.Loads = New List(Of Double)
            End If
            If sysInfoDoc.NodeDetails Is Nothing Then
                sysInfoDoc.NodeDetails = New RMS_Relay.NodeDetails
            End If
            If sysInfoDoc.Tunnels Is Nothing Then
                sysInfoDoc.Tunnels = New RMS_Relay.Tunnels
            End If
            If sysInfoDoc.MeshRf Is Nothing Then
                sysInfoDoc.MeshRf = New RMS_Relay.MeshRf
            End If
            Return sysInfoDoc
        Catch ex As Exception
            ' Err.Description carries the caught exception's message; it stays available until the
            ' next parse call clears it.
            strLastError = Err.Description
            Return Nothing
        End Try

    End Function
    Public Function LastError() As String
        Return strLastError
    End Function


End Class
