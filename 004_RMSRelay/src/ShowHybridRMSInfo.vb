Option Compare Text
Imports System.IO

Public Class ShowHybridRMSInfo
    Dim strRMSCallsign As String
    Dim strStatus As String = ""

    Public Sub New(strCall As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strRMSCallsign = strCall
    End Sub

    Private Sub ShowHybridRMSInfo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Get the current status info from the routingLib.
        strStatus = objRouting.GetRMSStatus(strRMSCallsign, strServiceCodes)
        txtStatus.Text = strStatus

        'Set the info pane to the top of the file
        txtStatus.Select(0, 0)
    End Sub
    Private Sub mnuSaveAs_Click(sender As Object, e As EventArgs) Handles mnuSaveAs.Click
        Dim fd As New SaveFileDialog
        fd.InitialDirectory = strLogsDirectory
        fd.FileName = strRMSCallsign & "_Info_" & FormatNetworkDate(Date.UtcNow) & ".txt"
        fd.Filter = "Text file|*.txt"
        fd.Title = "Save RMS information"
        If fd.ShowDialog() <> DialogResult.OK Then Return

        If Not fd.FileName = "" Then
            'Write the string to a text file.
            Try
                ' This writes the status captured at load, not any edits made in txtStatus, which
                ' is editable.
                File.WriteAllText(fd.FileName, strStatus)
                MessageBox.Show("The information has been written to " & fd.FileName)
            Catch ex As Exception
                MessageBox.Show("Error writing to " & fd.FileName & "  " & ex.Message)
            End Try
        End If
    End Sub

End Class
