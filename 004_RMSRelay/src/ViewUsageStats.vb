' Shows twelve months of usage counts in a grid and exports the same table to a delimited text
' file. Both paths read one row per month from objUsageStats and use intColIndex to pick which
' stats column fills each output column. The export path first reads the file name and delimiter
' from the ini file, lets the user change them in a dialog, and saves them back before writing the
' file.
Option Compare Text

Public Class ViewUsageStats
    ''' <summary>
    ''' Indexed by row number 0–11, so row 0 is JAN and row 11 is DEC.
    ''' </summary>
    Private strMonthName() As String = {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"}

    ''' <summary>
    ''' Maps each output column position to a column of the stats array. Entry 0 is the year, which
    ''' is joined into the month label rather than given its own cell, so both loops start at 1 and
    ''' the ten remaining entries fill cells 1–10.
    ''' </summary>
    Private intColIndex() As Integer = {objUsageStats.intUsixYear,
                                objUsageStats.intUsixConnectionTotal,
                                objUsageStats.intUsixConnectionCMS,
                                objUsageStats.intUsixConnectionRadio,
                                objUsageStats.intUsixConnectionSMTP,
                                objUsageStats.intUsixConnectionPOP,
                                objUsageStats.intUsixIncomingRadio,
                                objUsageStats.intUsixOutgoingCMS,
                                objUsageStats.intUsixOutgoingRadio,
                                objUsageStats.intUsixPoSync,
                                objUsageStats.intUsixOutgoingUser}

    Private Sub ViewUsageStats_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DisplayCounts()
    End Sub

    Private Sub DisplayCounts()
        ' Month runs 1–12, so subtracting 1 gives the zero-based row index; a UTC date in March
        ' gives 2, which highlights the MAR row.
        Dim intCurrentMonth As Integer = Date.UtcNow.Month - 1

        For intI = 0 To 11
            Dim newrow As New DataGridViewRow()
            ' CreateCells builds one cell per grid column, so the grid needs at least eleven
            ' columns for cells 0–10 to exist.
            newrow.CreateCells(grdStats)
            newrow.Cells(0).Value = strMonthName(intI) & " - " & objUsageStats.GetValue(intI, objUsageStats.intUsixYear).ToString
            If intI = intCurrentMonth Then
                newrow.Cells(0).Style.BackColor = Color.LightYellow
            Else
                newrow.Cells(0).Style.BackColor = Color.White
            End If
            For intClm = 1 To intColIndex.GetUpperBound(0)
                ' The format groups thousands, so 1234567 shows as "1,234,567" and zero shows as
                ' "0" rather than blank.
                newrow.Cells(intClm).Value = Format(objUsageStats.aryStats(intI, intColIndex(intClm)), "###,###,##0")
                If intI = intCurrentMonth Then
                    newrow.Cells(intClm).Style.BackColor = Color.LightYellow
                Else
                    newrow.Cells(intClm).Style.BackColor = Color.White
                End If
            Next intClm
            grdStats.Rows.Add(newrow)
        Next intI
        ' Without this, the grid keeps its default selected cell, which would stand out from the
        ' row highlighting.
        grdStats.ClearSelection()
    End Sub

    Private Sub mnuExport_Click(sender As Object, e As EventArgs) Handles mnuExport.Click
        Dim strFileName As String = ""
        Dim strDelimiter As String = ""

        ' Get settings from the ini file.
        strFileName = objINIFile.GetString("Properties", "Usage statistics Export File", "")
        ' The delimiter falls back to a comma when the ini file has no value for it.
        strDelimiter = objINIFile.GetString("Properties", "Usage statistics Column Delimiter", ",")

        ' Allow the user to update them if they want.
        Dim dlgGetFileName As New GetExportFileName(strFileName, strDelimiter)
        ' The ini settings are written only after OK with a non-empty file name, so cancelling
        ' leaves the stored settings unchanged.
        If dlgGetFileName.ShowDialog() = DialogResult.OK Then
            strFileName = dlgGetFileName.GetFileName
            ' Make sure that they didn't cancel out of the file selection dialog.
            If strFileName <> "" Then
                ' Update the settings.
                strDelimiter = dlgGetFileName.GetColumnDelimiter
                objINIFile.WriteString("Properties", "Usage statistics Export File", strFileName)
                objINIFile.WriteString("Properties", "Usage statistics Column Delimiter", strDelimiter)

                ' Generate the file.

                Dim strFileBuilder As New Text.StringBuilder
                ' The header order must match intColIndex entries 1–10, or the labels end up over
                ' the wrong columns.
                strFileBuilder.Append("Month" & strDelimiter &
                                      "Total Connections" & strDelimiter &
                                      "Winlink Connections" & strDelimiter &
                                      "Radio-only Connections" & strDelimiter &
                                      "SMTP Connections" & strDelimiter &
                                      "POP Connections" & strDelimiter &
                                      "Received Radio-only" & strDelimiter &
                                      "Sent Winlink" & strDelimiter &
                                      "Sent Radio-only" & strDelimiter &
                                      "Post Office Sync" & strDelimiter &
                                      "User downloads")
                strFileBuilder.AppendLine()


                For intRow = 0 To 11
                    ' Values are written with plain ToString and no thousands grouping, so a comma
                    ' delimiter does not split numbers such as 1234 into two fields.
                    strFileBuilder.Append(strMonthName(intRow) & " - " & objUsageStats.aryStats(intRow, objUsageStats.intUsixYear).ToString)
                    For intClm = 1 To intColIndex.GetUpperBound(0)
                        strFileBuilder.Append(strDelimiter & objUsageStats.aryStats(intRow, intColIndex(intClm)).ToString)
                    Next
                    strFileBuilder.AppendLine()

                Next
                ' Write it to the file selected.
                Try
                    ' WriteAllText replaces any existing file at this path instead of appending to
                    ' it.
                    IO.File.WriteAllText(strFileName, strFileBuilder.ToString)
                    MsgBox("Statistics were exported to " & strFileName)
                Catch ex As Exception
                    MsgBox("Error creating export file: " & Err.Description)
                End Try
            End If
        End If
    End Sub

End Class
