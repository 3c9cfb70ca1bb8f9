''' <summary>
''' Frequency restrictions of this station: the allowed, excluded and Pactor 3/4 ranges, one
''' "low-high" range in kHz per line, kept in the Data folder files that PackageNetworkParameters
''' reads when RegisterNetworkParameters reports them to the network and the route calculator.
''' </summary>
Public Class DialogFrequencyRanges

    Private strAllowedFile As String = "AllowedFrequencies.txt"
    Private strExcludedFile As String = "ExcludedFrequencies.txt"
    Private strP3P4File As String = "P3P4Frequencies.txt"

    Private Sub DialogFrequencyRanges_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtAllowed.Text = ReadRanges(strAllowedFile)
        txtExcluded.Text = ReadRanges(strExcludedFile)
        txtP3P4.Text = ReadRanges(strP3P4File)
    End Sub

    ''' <summary>
    ''' A missing or unreadable file shows as an empty list, which means no restriction.
    ''' </summary>
    Private Function ReadRanges(strFile As String) As String
        Try
            If IO.File.Exists(strDataDirectory & strFile) Then Return IO.File.ReadAllText(strDataDirectory & strFile)
        Catch ex As Exception
            Exception("[DialogFrequencyRanges.ReadRanges] " & strFile & ": " & ex.Message, False)
        End Try
        Return ""
    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strError As String

        ' The three lists are checked with the same rules (1 = allowed, 2 = excluded, 3 = Pactor
        ' 3/4) before any file is written, so a bad line leaves every file as it was.
        strError = SetFrequencyRestriction(txtAllowed.Text, 1)
        If strError = "" Then strError = SetFrequencyRestriction(txtExcluded.Text, 2)
        If strError = "" Then strError = SetFrequencyRestriction(txtP3P4.Text, 3)
        If strError <> "" Then
            MsgBox(strError, MsgBoxStyle.Exclamation, "Frequency restrictions")
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        Try
            IO.File.WriteAllText(strDataDirectory & strAllowedFile, CleanRanges(txtAllowed.Text))
            IO.File.WriteAllText(strDataDirectory & strExcludedFile, CleanRanges(txtExcluded.Text))
            IO.File.WriteAllText(strDataDirectory & strP3P4File, CleanRanges(txtP3P4.Text))
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            Exception("[DialogFrequencyRanges.btnSave_Click] " & ex.Message, False)
            MsgBox("Unable to save the frequency restrictions: " & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        strError = RegisterNetworkParameters()
        Me.Cursor = Cursors.Default
        If strError <> "" Then MsgBox(strError, MsgBoxStyle.Exclamation, "Error registering parameters")

        Me.Close()
    End Sub

    ''' <summary>
    ''' One trimmed range per line with CR LF between them, whatever line ends the text box used,
    ''' and no blank lines: PackageNetworkParameters turns each CR into the ";" between ranges.
    ''' </summary>
    Private Function CleanRanges(strText As String) As String
        Dim lstLines As New List(Of String)
        For Each strLine As String In strText.Replace(vbCr, "").Split(CChar(vbLf))
            If strLine.Trim <> "" Then lstLines.Add(strLine.Trim)
        Next
        Return String.Join(vbCrLf, lstLines)
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
