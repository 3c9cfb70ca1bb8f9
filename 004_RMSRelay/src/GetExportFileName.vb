' Modal dialog that collects an export file path and a column delimiter, starting from defaults
' passed to the constructor. The caller reads the results through GetFileName and
' GetColumnDelimiter after the dialog returns OK. Accept checks both fields before setting that
' result, and Cancel sets Cancel. Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text

Public Class GetExportFileName

    Private strFileName As String = ""
    Private strColumnDelimiter As String = ","

    Public Sub New(ByVal strDefName As String, ByVal strDefColumnDelimiter As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strFileName = strDefName
        strColumnDelimiter = strDefColumnDelimiter

    End Sub

    Public Function GetFileName() As String
        Return strFileName
    End Function

    Public Function GetColumnDelimiter() As String
        Return strColumnDelimiter
    End Function

    Private Sub GetExportFileName_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtExportFile.Text = strFileName
        txtColumnDelimiter.Text = strColumnDelimiter
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Dim objDlg As New SaveFileDialog
        ' The save dialog always proposes a fixed .csv name instead of the current text box value;
        ' only an OK choice replaces the text.
        objDlg.DefaultExt = ".csv"
        objDlg.FileName = "Winlink_Traffic.csv"
        objDlg.Title = "File to export statistics to"

        If objDlg.ShowDialog = DialogResult.OK Then
            txtExportFile.Text = objDlg.FileName
        End If

    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click

        ' The name is trimmed and stored before the delimiter check, so if that check fails the
        ' field already holds the new name.
        strFileName = txtExportFile.Text.Trim
        If strFileName = "" Then
            MsgBox("You must enter a file specification.")
            txtExportFile.Focus()
            Exit Sub
        End If

        ' The delimiter is not trimmed, so a space can serve as a delimiter; only an empty box is
        ' rejected.
        strColumnDelimiter = txtColumnDelimiter.Text
        If strColumnDelimiter = "" Then
            MsgBox("You must specify a column delimiter character.")
            txtColumnDelimiter.Focus()
            Exit Sub
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub
End Class
