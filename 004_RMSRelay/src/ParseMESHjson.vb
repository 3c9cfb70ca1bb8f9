Imports Newtonsoft.Json

''' <summary>
''' Turns the status JSON into a SysInfoDocument and offers two lazy filters over the result.
''' ParseSysinfoJson should run first, because it gives back a document whose lists and sections are
''' never Nothing. On failure it returns Nothing and keeps the error text, which LastError reports
''' for the most recent parse only. Both filters accept a Nothing document and then yield nothing.
''' </summary>
Public Class ParseMESHjson

    Private strLastError As String

    Public Function ParseSysinfoJson(strJson As String) As SysInfoDocument
        ' Cleared first so that a successful parse does not report an earlier failure.
        strLastError = ""

        ' Replace "<value>": "0" with "<value>": false, and "<value>": "1" with "<value>": true
        strJson = strJson.Replace("""mesh_gateway"": ""0""", """mesh_gateway"": false").Replace("""mesh_gateway"": ""1""", """mesh_gateway"": true").Replace("""mesh_supernode"": ""0""", """mesh_supernode"": false").Replace("""mesh_supernode"": ""1""", """mesh_supernode"": true")

        Try
            Dim obj = JsonConvert.DeserializeObject(Of SysInfoDocument)(strJson)

            ' Missing sections are replaced with empty objects so that callers and the filters can
            ' read or loop without null checks. An empty SysInfo also gets an empty Loads list.
            If obj.Interfaces Is Nothing Then obj.Interfaces = New List(Of NetInterface)()
            If obj.Services Is Nothing Then obj.Services = New List(Of Service)()
            If obj.SysInfo Is Nothing Then obj.SysInfo = New SystemInfo With {
                                                        .Loads = New List(Of Double)()
                                                    }
            If obj.NodeDetails Is Nothing Then obj.NodeDetails = New NodeDetails()
            If obj.Tunnels Is Nothing Then obj.Tunnels = New Tunnels()
            If obj.MeshRf Is Nothing Then obj.MeshRf = New MeshRf()

            Return obj
        Catch
            ' Any exception, such as malformed JSON, ends up here, and the error message is kept
            ' for LastError.
            strLastError = Err.Description
            Return Nothing
        End Try
    End Function

    Public Function LastError() As String
        Return strLastError
    End Function

    ''' <summary>
    ''' Runs lazily, and yields only interfaces whose Ip contains a character other than whitespace.
    ''' </summary>
    Public Iterator Function NetworkInterfaceWithIP(doc As SysInfoDocument) As IEnumerable(Of NetInterface)
        If doc Is Nothing OrElse doc.Interfaces Is Nothing Then Return ' yields nothing

        For Each nic In doc.Interfaces
            If Not String.IsNullOrWhiteSpace(nic.Ip) Then
                Yield nic
            End If
        Next
    End Function

    ''' <summary>
    ''' The match is a case-insensitive substring test, so the tag "chat" matches a service named
    ''' "MeshChat". An empty tag yields nothing.
    ''' </summary>
    Public Iterator Function ServicesWithTag(doc As SysInfoDocument, tag As String) As IEnumerable(Of Service)
        If doc Is Nothing OrElse doc.Services Is Nothing OrElse String.IsNullOrEmpty(tag) Then Return

        For Each svc In doc.Services
            If Not String.IsNullOrEmpty(svc.Name) AndAlso
               svc.Name.IndexOf(tag, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Yield svc
            End If
        Next
    End Function

End Class
