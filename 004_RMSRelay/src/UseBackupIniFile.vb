' Dialog that lists backup .ini files by the time stamp in their names and copies the chosen one
' over RMS Relay.ini in the execution directory. The constructor sorts the names in descending
' order, and Load fills the combo box in that same order. The button handler relies on the combo
' index matching the array index.
Option Compare Text
Imports System.IO

Public Class UseBackupIniFile
    Private aryFiles() As String

    Public Sub New(aryFilesAvailable() As String)
        InitializeComponent()
        ' When the names share a prefix, descending order puts the latest stamp first, so that
        ' backup becomes Load's default.
        aryFiles = aryFilesAvailable.OrderBy(Function(x) x).Reverse.ToArray
    End Sub

    Private Sub UseBackupIniFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strDefaultDate As String = ""
        Dim intIndex As Integer

        For Each strFile As String In aryFiles
            ' Add to the combobox
            intIndex = strFile.IndexOf("_"c)
            ' Takes the 14 characters after the first underscore as the stamp and shows it in
            ' local time.
            Dim strDate As String = FormatDateDash(ParseNetworkDate(strFile.Substring(intIndex + 1, 14), Date.UtcNow, "Use backup .ini file").ToLocalTime, False)
            cmbFileDates.Items.Add(strDate)

            If strDefaultDate = "" Then strDefaultDate = strDate
        Next

        cmbFileDates.Text = strDefaultDate
    End Sub

    Private Sub btnUseBackupFile_Click(sender As Object, e As EventArgs) Handles btnUseBackupFile.Click
        Dim intIndex As Integer = cmbFileDates.SelectedIndex
        If intIndex >= 0 Then
            Dim strDate As String = cmbFileDates.Text
            Dim strFile As String = aryFiles(intIndex)

            ' Drops the reference to the loaded settings before the file under it is replaced.
            If objINIFile IsNot Nothing Then objINIFile = Nothing

            ' Now copy it in place
            Dim strNewFile As String = strExecutionDirectory & "RMS Relay.ini"
            If File.Exists(strNewFile) Then IO.File.Delete(strNewFile)
            Try
                IO.File.Copy(strFile, strNewFile, True)
                MsgBox("RMS Relay.ini file has been restored from the backup saved " & strDate, MsgBoxStyle.Information)
            Catch ex As Exception
                MsgBox("Exception copying backup .ini file: " & Err.Description, MsgBoxStyle.Exclamation)
            End Try

        End If

        ' OK is returned even when nothing was selected or the copy failed.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
