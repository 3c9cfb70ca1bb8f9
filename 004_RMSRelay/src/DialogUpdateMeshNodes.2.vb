' Fetches the services advertised by an AREDN mesh master node, keeps the ones that look like
' Winlink post offices, and stores them as JSON rows in RelayMeshNodes so they can be selected
' later. The load handler fills the master node and filter boxes from the INI file and records the
' relay's two listening ports. The update handler saves those settings, queries the master node
' through objWL2KInterop, filters and normalises each service, and then replaces the table
' contents. Option Compare Text makes the = string tests here case-insensitive, such as the
' "(none)" and port checks.
Option Compare Text

Imports WinlinkInterop
Imports WinlinkServiceClasses

Public Class DialogUpdateMeshNodes
    ''' <summary>
    ''' Rebuilt on each update click, holding only the services that pass the port or filter test.
    ''' </summary>
    Dim lstMeshNodes As List(Of MeshNodeEntry)
    Dim strRMSRelayPort As String
    Dim strPoSyncPort As String

    Private Sub DialogUpdateMeshNodes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtMasterNode.Text = objINIFile.GetString("Post Office Sync", "Mesh Master Node", "localnode.local.mesh")
        Dim strFilters As String = objINIFile.GetString("Post Office Sync", "Mesh Winlink Filters", "WINLINK;POST OFFICE")
        ' SaveSettings writes an empty filter as "(none)". Here it becomes an empty box again,
        ' which the update handler treats as accepting every service.
        If strFilters = "(none)" Then strFilters = ""
        txtWinlinkFilters.Text = strFilters
        ' Kept as strings so they can be compared with the run of digits cut from each service
        ' link.
        strRMSRelayPort = intIncomingConnectionPort.ToString
        strPoSyncPort = intPoSyncPort.ToString
    End Sub

    Private Sub btnUpdateNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateNodes.Click
        Cursor = Cursors.WaitCursor
        txtStatus.Text = "Getting list of nodes"
        txtStatus.Refresh()
        Application.DoEvents()

        ' Settings are saved before the query, so the master node and filters are kept even when
        ' the node cannot be reached.
        SaveSettings()
        Dim objSvcRecord As WinlinkServiceClasses.MeshNodeServicesRecord = objWL2KInterop.GetMeshNodeServicesRecord(txtMasterNode.Text.Trim)
        If objSvcRecord Is Nothing Then
            Cursor = Cursors.Default
            txtStatus.Text = "Unable to get info from master node"
            txtStatus.Refresh()
            Application.DoEvents()
            MessageBox.Show("Unable to get info from master node " & txtMasterNode.Text.Trim & vbCrLf &
                            "Your computer must be connected to an AREDN MESH node running firmware version 3.17.1.0RC1 or later.",
                            "Error getting master node info", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtStatus.Refresh()
            Application.DoEvents()
            Exit Sub
        End If

        lstMeshNodes = New List(Of MeshNodeEntry)
        Dim strWlFilters As String = txtWinlinkFilters.Text.Trim
        Dim arWlFilters() As String = strWlFilters.Split(";"c)
        For Each objService In objSvcRecord.services
            Dim blnGood As Boolean = False
            Dim objMeshService = New MeshNodeEntry
            objMeshService.ServiceName = objService.name.Trim.Replace("|", "_")
            objMeshService.ServiceLink = objService.link.Trim
            ' The host part starts after the scheme, and a link with no "://" is used whole.
            Dim idx As Integer = objService.link.IndexOf("://")
            Dim strSvcInfo As String
            If idx >= 0 Then
                strSvcInfo = objService.link.Substring(idx + 3)
            Else
                strSvcInfo = objService.link
            End If
            objMeshService.port = ""
            idx = strSvcInfo.IndexOf(":")
            If idx > 0 Then
                idx += 1
                Dim idx2 As Integer = idx
                While idx2 < strSvcInfo.Length AndAlso Char.IsDigit(strSvcInfo(idx2))
                    idx2 += 1
                End While
                objMeshService.port = strSvcInfo.Substring(idx, idx2 - idx)
                strSvcInfo = strSvcInfo.Substring(0, idx - 1)
                ' A port equal to either local listening port accepts the service, whatever its
                ' name.
                If objMeshService.port = strRMSRelayPort Or objMeshService.port = strPoSyncPort Then
                    blnGood = True
                End If
            End If
            idx = strSvcInfo.IndexOf(".local.mesh")
            ' "node1" becomes "node1.local.mesh", while a host that already holds the suffix is
            ' left alone.
            If idx < 0 Then strSvcInfo = strSvcInfo & ".local.mesh"
            objMeshService.ip = strSvcInfo
            ' The parsed port only feeds the acceptance test above and is not stored.
            objMeshService.port = strPoSyncPort     ' default is to always use the port that the RMS Relay listens on for Winlink PO Sync connections
            If strWlFilters = "" OrElse arWlFilters.Count = 0 Then
                blnGood = True
            Else
                For Each strService In arWlFilters
                    ' Each nonblank filter is tested against the uppercased name, so a filter
                    ' matches only where its letters are uppercase. Names containing "not in svc"
                    ' in any case fail this test, but a port match above still accepts them.
                    If strService.Trim <> "" AndAlso objService.name.ToUpper.Contains(strService.Trim) AndAlso
                            Not objService.name.ToLower.Contains("not in svc") Then
                        blnGood = True
                    End If
                Next
            End If
            If blnGood Then
                objMeshService.DisplayName = objMeshService.ServiceName & " - " & objMeshService.ip.Replace(".local.mesh", "")
                lstMeshNodes.Add(objMeshService)
            End If
        Next

        ' update the database table RelayMeshNodes
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayMeshNodes;", False)
        ' The table was just emptied, so it ends up holding exactly this update's list. An
        ' unreachable master node exits earlier and leaves the old rows in place.
        For Each objMeshNode As MeshNodeEntry In lstMeshNodes
            Dim strJson As String = JsonSerializer(Of MeshNodeEntry).Serialize(objMeshNode)
            ' Single quotes are doubled so that names and JSON containing apostrophes stay valid
            ' SQL string literals.
            Dim strSQL As String = "INSERT INTO RelayMeshNodes (DisplayName,Json,Timestamp) VALUES ('" & objMeshNode.DisplayName.Replace("'", "''") & "','" + strJson.Replace("'", "''") +
                    "','" + FormatNetTime() + "');"
            Dim blnRetc = objSQLdatabase.ExecuteNonQuery(strSQL, False)
        Next

        Cursor = Cursors.Default
        ' The table has already been cleared by this point, so an empty result also leaves
        ' RelayMeshNodes empty.
        If lstMeshNodes.Count = 0 Then
            txtStatus.Text = "No MESH advertised services for Winlink"
            txtStatus.Refresh()
            Application.DoEvents()
            MessageBox.Show("No MESH advertised services for Winlink post office servers were found.  Check your filters and the advertised services on the MESH nodes.")
            txtStatus.Text = ""
            Exit Sub
        End If

        txtStatus.Text = lstMeshNodes.Count.ToString & " advertised MESH services for Winlink"
        txtStatus.Refresh()
        Application.DoEvents()
        MessageBox.Show(lstMeshNodes.Count.ToString & " advertised MESH services for Winlink post offices were found." & vbCrLf &
                        "Exit to the screen where you can select the service to add to your favorite post office server list.", "Success")
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        SaveSettings()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the same keys the load handler reads, then flushes so they are persisted.
    ''' </summary>
    Private Sub SaveSettings()
        objINIFile.WriteString("Post Office Sync", "Mesh Master Node", txtMasterNode.Text.Trim)
        Dim strFilters = txtWinlinkFilters.Text.Trim
        If strFilters = "" Then strFilters = "(none)"
        objINIFile.WriteString("Post Office Sync", "Mesh Winlink Filters", strFilters)
        objINIFile.Flush()
    End Sub

    ''' <summary>
    ''' Shows the master node's raw service JSON without filtering it or touching the database or
    ''' settings.
    ''' </summary>
    Private Sub btnViewJson_Click(sender As Object, e As EventArgs) Handles btnViewJson.Click
        Cursor = Cursors.WaitCursor
        Dim strJson As String = objWL2KInterop.GetMeshNodeServicesJson(txtMasterNode.Text.Trim)
        Cursor = Cursors.Default
        Dim dlg As New ViewMeshServicesJson(strJson)
        dlg.ShowDialog()
    End Sub

End Class
