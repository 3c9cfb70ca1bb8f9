''' <summary>
''' Master station control: whether this station acts as a master RMS (only when its privileges
''' allow it, see SetForwardingPrivileges), and the master RMS list of the SQL database, where
''' entries are added and enabled or disabled.
''' </summary>
Public Class DialogMasterRMS

    Private Sub DialogMasterRMS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkMasterRMS.Checked = blnIsMasterRMS
        chkMasterRMS.Enabled = blnAllowMasterRMS

        ' Without the SQL database there is no master list to show or change.
        If objSQLdatabase Is Nothing Then
            grdMasterRMS.Enabled = False
            btnAddRMS.Enabled = False
            Exit Sub
        End If

        Try
            For Each objEntry As RMSDatabaseLib.RMSDatabaseLib.MasterRMS In objSQLdatabase.GetMasterRMSList()
                AddRow(objEntry.strCallsign, objEntry.blnEnabled, objEntry.dttLastUpdate)
            Next
        Catch ex As Exception
            Exception("[DialogMasterRMS_Load] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' A station that has never been updated is stored with a zero time and shows an empty cell.
    ''' </summary>
    Private Sub AddRow(strCallsign As String, blnEnabled As Boolean, dttLastUpdate As Date)
        Dim strLastUpdate As String = ""
        If dttLastUpdate > Date.MinValue Then strLastUpdate = dttLastUpdate.ToString("yyyy-MM-dd HH:mm")
        grdMasterRMS.Rows.Add(strCallsign, blnEnabled, strLastUpdate)
    End Sub

    Private Sub btnAddRMS_Click(sender As Object, e As EventArgs) Handles btnAddRMS.Click
        Dim dlgAdd As New AddMasterRMS

        If dlgAdd.ShowDialog() <> DialogResult.OK Then Exit Sub

        For Each objRow As DataGridViewRow In grdMasterRMS.Rows
            If CStr(objRow.Cells(colCallsign.Index).Value) = dlgAdd.strRMSCallsign Then
                MsgBox(dlgAdd.strRMSCallsign & " is already in the list.", MsgBoxStyle.Information)
                Exit Sub
            End If
        Next

        Try
            ' The station is added with this station's service codes, so it is always accepted as
            ' serving them.
            If objSQLdatabase.AddMasterRMS(dlgAdd.strRMSCallsign, strServiceCodes) Then
                AddRow(dlgAdd.strRMSCallsign, True, Date.MinValue)
            Else
                MsgBox("Unable to add " & dlgAdd.strRMSCallsign & " to the master RMS list.", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            Exception("[DialogMasterRMS.btnAddRMS_Click] " & ex.Message, False)
            MsgBox("Unable to add " & dlgAdd.strRMSCallsign & " to the master RMS list: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            If objSQLdatabase IsNot Nothing Then
                ' Commits a check box still being edited before the rows are read.
                grdMasterRMS.EndEdit()
                For Each objRow As DataGridViewRow In grdMasterRMS.Rows
                    objSQLdatabase.EnableMasterRMS(CStr(objRow.Cells(colCallsign.Index).Value), CBool(objRow.Cells(colEnabled.Index).Value))
                Next
            End If
            If chkMasterRMS.Checked <> blnIsMasterRMS Then SetMasterRMS(chkMasterRMS.Checked)
        Catch ex As Exception
            Exception("[DialogMasterRMS.btnSave_Click] " & ex.Message, False)
            MsgBox("Unable to save the master RMS settings: " & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
