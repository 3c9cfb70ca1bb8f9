''' <summary>
''' Lists the hybrid RMS known to the network with the option codes each reports
''' (objRouting.GetHybridRMSList). A double-click shows the status of one in ShowHybridRMSInfo.
''' </summary>
Public Class ViewHybridRMSStatus

    Private Sub ViewHybridRMSStatus_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim dicHybrid As Dictionary(Of String, String) = Nothing

        If objRouting Is Nothing Then
            lblInstructions.Text = "Routing information is not available."
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        Try
            dicHybrid = objRouting.GetHybridRMSList(strSiteCallsign)
        Catch ex As Exception
            Exception("[ViewHybridRMSStatus_Load] " & ex.Message, False)
        End Try
        Me.Cursor = Cursors.Default

        ' Nothing comes back when the network parameters could not be read.
        If dicHybrid Is Nothing Then
            lblInstructions.Text = "The list of hybrid RMS is not available."
            Exit Sub
        End If

        For Each strCallsign As String In dicHybrid.Keys.OrderBy(Function(s) s)
            grdHybridRMS.Rows.Add(strCallsign, dicHybrid(strCallsign))
        Next
    End Sub

    Private Sub grdHybridRMS_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdHybridRMS.CellDoubleClick
        ' A double-click on the column headers gives a row index of -1.
        If e.RowIndex < 0 Then Exit Sub

        Dim dlgInfo As New ShowHybridRMSInfo(CStr(grdHybridRMS.Rows(e.RowIndex).Cells(colCallsign.Index).Value))
        dlgInfo.ShowDialog()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
