' Loads routing information on first use and then fills the grid with every MPS key whose list
' includes the site callsign. If loading fails, the error is shown and the grid is left unchanged.
Option Compare Text

Public Class DialogMPSUsers
    Private Sub DialogMPSUsers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strError As String
        Dim strMPS As Dictionary(Of String, List(Of String))
        Dim MPSPair As KeyValuePair(Of String, List(Of String))
        Dim rowMPS As DataGridViewRow
        'ensure that we have routing information before trying to access it

        If blnHaveMPS = False Then 'see if we can load routing info
            ' An empty return means success; any other text is an error message and stops the
            ' load.
            strError = SetUpRoutingInformation()
            If strError <> "" Then
                blnHaveMPS = False
                MessageBox.Show(strError)
                Exit Sub
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        strMPS = objRouting.GetMPSList()
        grdMPSUsers.Rows.Clear()
        For Each MPSPair In strMPS
            rowMPS = New DataGridViewRow
            rowMPS.CreateCells(grdMPSUsers)
            ' A row is built for every entry, but it is only added when this site's callsign
            ' appears in that entry's list.
            If MPSPair.Value.Contains(strSiteCallsign) Then
                rowMPS.Cells(0).Value = MPSPair.Key
                grdMPSUsers.Rows.Add(rowMPS)
            End If
        Next
        Me.Cursor = Cursors.Default
    End Sub


End Class
