Option Compare Text
Imports System.Windows
Imports WinlinkServiceClasses
Imports WinlinkInterop

''' <summary>
''' Fetches the node's sysinfo JSON, keeps matching services as MeshNodeEntry items and stores them
''' in the RelayMeshNodes table, while its settings round-trip through the INI file's Post Office
''' Sync section.
''' </summary>
Public Class DialogUpdateMeshNodes
    ''' <summary>
    ''' Rebuilt on every update click, it holds only the services that passed the port test or the
    ''' filter test.
    ''' </summary>
    Dim lstMeshNodes As List(Of MeshNodeEntry)
    ''' <summary>
    ''' Port numbers are kept as text so they compare directly with the digit string cut from a
    ''' service link.
    ''' </summary>
    Dim strRMSRelayPort As String
    Dim strPoSyncPort As String

    Private Sub DialogUpdateMeshNodes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtMasterNode.Text = objINIFile.GetString("Post Office Sync", "Mesh Master Node", "localnode.local.mesh")
        Dim str = objINIFile.GetString("Post Office Sync", "Mesh Winlink Filters", "WINLINK;POST OFFICE")
        ' "(none)" is the marker SaveSettings writes for an empty filter, and under Option Compare
        ' Text this match ignores case.
        If str = "(none)" Then str = ""
        txtWinlinkFilters.Text = str

        ' Captured once at load, so later changes to the global ports are not seen by this dialog.
        strRMSRelayPort = intIncomingConnectionPort.ToString
        strPoSyncPort = intPoSyncPort.ToString
    End Sub

    Private Sub btnUpdateNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateNodes.Click
        Dim x As Integer
        Dim fSelectedEntry As Boolean

        Cursor = Cursors.WaitCursor
        '***** Get the list of nodes via HTTP request
        txtStatus.Text = "Getting list of nodes"
        ' Refresh plus DoEvents lets the status text paint before the blocking HTTP request ties
        ' up the UI thread.
        txtStatus.Refresh()
        Application.DoEvents()
        ' Settings are saved before the request, so they persist even if the update fails.
        SaveSettings()

        Dim strJson As String = objWL2KInterop.HttpClientRequest($"http://{txtMasterNode.Text.Trim}:8080/cgi-bin/sysinfo.json?services=1")
        ' A Nothing result or a leading asterisk means the request failed, and in the asterisk
        ' case the rest of the string is the error text shown to the user.
        If strJson Is Nothing OrElse strJson(0) = "*"c Then
            Cursor = Cursors.Default
            SetStatus("Unable to get info from master node")
            If strJson IsNot Nothing Then
                MessageBox.Show($"Unable to get info from master node {txtMasterNode.Text.Trim}" + vbCrLf + strJson.Substring(1) + vbCrLf + "Your computer must be connected to an AREDN MESH node.", "Error getting master node info", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show($"Unable to get info from master node {txtMasterNode.Text.Trim}" + vbCrLf + "Your computer must be connected to an AREDN MESH node.", "Error getting master node info", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return
        End If    ' in case of error getting info

        '**** Parse the Json
        Dim objParser As New ParseMESHjson()
        ' Returns Nothing on failure, with the reason left in LastError.
        Dim SysInfoDoc As SysInfoDocument = objParser.ParseSysinfoJson(strJson)
        If SysInfoDoc Is Nothing Then
            Cursor = Cursors.Default
            MessageBox.Show($"Error processing system info: {objParser.LastError}", "Parsing error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If    ' is JSON was parsed

        '*** Get the AREDN services for Winlink that have ports of the RMS Relay and PoSync
        lstMeshNodes = New List(Of MeshNodeEntry)

        '*** Get filters
        Dim strFilters As String = txtWinlinkFilters.Text.Trim
        Dim strFilter() As String = strFilters.Split(";"c)

        For Each objService In SysInfoDoc.Services
            ' Services without both a link and a name are skipped entirely.
            If objService.Link IsNot Nothing AndAlso objService.Link <> "" AndAlso objService.Name IsNot Nothing AndAlso objService.Name <> "" Then
                fSelectedEntry = False     ' if the entry has passed the filter test

                ' *** Define a new MeshNodeEntry
                Dim objNode As New MeshNodeEntry
                ' Pipes are replaced with underscores in the stored name.
                objNode.ServiceName = objService.Name.Trim.Replace("|", "_")
                objNode.ServiceLink = objService.Link.Trim

                '*** Get the IP address and port, if any
                x = objService.Link.IndexOf("://")
                Dim strIP As String                 ' link with http:// prefix removed
                If x >= 0 Then
                    strIP = objService.Link.Substring(x + 3)
                Else
                    strIP = objService.Link
                End If
                objNode.port = ""
                x = strIP.IndexOf(":")
                If x > 0 Then
                    x += 1
                    Dim y = x         ' scan end of digit string
                    Do While y < strIP.Length AndAlso Char.IsDigit(strIP(y))
                        y += 1
                    Loop
                    objNode.port = strIP.Substring(x, y - x)
                    strIP = strIP.Substring(0, x - 1)      ' trim port off
                    ' A service on the relay's or PoSync's port is selected here, and the filter
                    ' test below can only add selections, never remove this one.
                    If objNode.port = strRMSRelayPort Or objNode.port = strPoSyncPort Then
                        ' *** Is either the RMS Relay or PoSync port, so always list
                        '     even if the name is missing or doesn't contain Winlink
                        fSelectedEntry = True
                    End If
                End If
                x = strIP.IndexOf(".local.mesh")
                ' For example node1 becomes node1.local.mesh, while text already containing
                ' .local.mesh is kept unchanged.
                If x < 0 Then   ' if node name is not fully qualified with .local.mesh
                    strIP = strIP & ".local.mesh"
                End If

                objNode.ip = strIP
                ' The port parsed from the link only decides selection; every stored entry gets
                ' the PoSync port.
                objNode.port = strPoSyncPort

                '*** Now test to see if entry passes the filters, if any
                If strFilters = "" OrElse strFilter.Count = 0 Then
                    fSelectedEntry = True    ' no filters selected so pass everthing
                Else
                    '*** Check to see if any filters pass
                    For Each filter As String In strFilter
                        ' The text box upper-cases filters, so the name is upper-cased before the
                        ' substring test. An empty segment, as from a trailing semicolon, matches
                        ' nothing.
                        If filter.Trim <> "" AndAlso objService.Name.ToUpper.Contains(filter.Trim) Then     ' if the filter string is contained in the name
                            ' The "not in svc" exclusion only blocks a filter match, so a port
                            ' match set earlier still keeps the entry.
                            If Not objService.Name.ToLower.Contains("not in svc") Then  ' even though content match, exclude if "not in Svc" in name
                                fSelectedEntry = True
                            End If
                        End If
                    Next
                End If

                If fSelectedEntry Then
                    '****** Build the entry for the combobox
                    objNode.DisplayName = objNode.ServiceName & " - " & objNode.ip.Replace(".local.mesh", "")
                    lstMeshNodes.Add(objNode)
                End If       ' if entry matches the filter
            End If
        Next

        ' *** Add the nodes to the relay's database as a backup
        objSQLdatabase.ExecuteNonQuery($"DELETE FROM RelayMeshNodes;", False)    ' do this in case error
        ' The table is cleared first, so after an update it holds exactly this run's list, each
        ' row keyed by display name with the whole entry serialized as JSON plus a timestamp.
        For Each Node In lstMeshNodes
            Dim strjsonData = JsonSerializer(Of MeshNodeEntry).Serialize(Node)
            objSQLdatabase.ExecuteNonQuery($"INSERT INTO RelayMeshNodes (DisplayName,Json,Timestamp) VALUES (@id, @json, @ts)", New Dictionary(Of String, Object) From {{"@id", Node.DisplayName}, {"@json", strjsonData}, {"@ts", FormatNetTime()}}, False)
        Next

        '*** Setup the combobox (or other control on parent)
        Cursor = Cursors.Default
        ' When nothing is found the status is cleared after the message; on success it keeps
        ' showing the count.
        If lstMeshNodes.Count = 0 Then
            txtStatus.Text = "No MESH advertised services for Winlink"
            txtStatus.Refresh()
            Application.DoEvents()
            MessageBox.Show($"No MESH advertised services for Winlink post office servers were found.  Check your filters and the advertised services on the MESH nodes.")
            txtStatus.Text = ""
        Else
            txtStatus.Text = $"{lstMeshNodes.Count.ToString} advertised MESH services for Winlink"
            txtStatus.Refresh()
            Application.DoEvents()
            MessageBox.Show($"{lstMeshNodes.Count.ToString} advertised MESH services for Winlink post offices were found.{vbCrLf}Exit to the screen where you can select the service to add to your favorite post office server list.", "Success")
        End If
    End Sub

    ''' <summary>
    ''' Repaints at once through Refresh and DoEvents, since callers run on the UI thread.
    ''' </summary>
    Private Sub SetStatus(strStatus As String)
        txtStatus.Text = strStatus
        txtStatus.Refresh()
        Application.DoEvents()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' Settings are saved on exit as well as before each update.
        SaveSettings()
        Me.Close()
    End Sub

    Private Sub SaveSettings()
        objINIFile.WriteString("Post Office Sync", "Mesh Master Node", txtMasterNode.Text.Trim)
        Dim strValue As String = txtWinlinkFilters.Text.Trim
        ' An empty filter is written as the "(none)" marker, which Load turns back into an empty
        ' box.
        If strValue = "" Then strValue = "(none)"
        objINIFile.WriteString("Post Office Sync", "Mesh Winlink Filters", strValue)
        objINIFile.Flush()
    End Sub

    Private Sub btnViewJson_Click(sender As Object, e As EventArgs) Handles btnViewJson.Click
        Cursor = Cursors.WaitCursor
        ' Same request as the update, but the raw text is saved without parsing.
        Dim strJson As String = objWL2KInterop.HttpClientRequest($"http://{txtMasterNode.Text.Trim}:8080/cgi-bin/sysinfo.json?services=1")
        Cursor = Cursors.Default
        If strJson Is Nothing Then
            MessageBox.Show($"Unable to get list of services.  Are you connected to an AREDN node?", "Cannot get list of services", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ' A leading asterisk marks a failed request whose error text follows it.
        If strJson(0) = "*"c Then
            MessageBox.Show($"Unable to get list of services.{vbCrLf}{strJson.Substring(1)}{vbCrLf}Are you connected to an AREDN node?", "Cannot get list of services", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim SaveFileDialog As New SaveFileDialog()
        SaveFileDialog.DefaultExt = ".txt"
        SaveFileDialog.FileName = "sysinfo_json.txt"
        SaveFileDialog.Title = "Specify file for AREDN system data"

        If SaveFileDialog.ShowDialog() = DialogResult.OK Then
            Try
                ' If the write throws, Err.Description in the Catch holds that exception's
                ' message.
                IO.File.WriteAllText(SaveFileDialog.FileName, strJson)
                MessageBox.Show($"The json system information has been written to {SaveFileDialog.FileName}", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch
                MessageBox.Show($"Error writing to output file: {Err.Description}", "Write error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
End Class
