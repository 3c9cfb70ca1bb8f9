' Keeps a rolling twelve-month table of connection and message counters, saves it as one string in
' the .ini file and posts it to the Winlink system from time to time. Each row is a calendar month
' (row 0 is January). Column 0 holds the year the row's counts belong to, and columns 1 to 10 hold
' the counters. ReadStatistics loads the saved string over the table the constructor built, and
' the Count methods bump the current month through IncCount. WriteStats saves the table when it
' has changed, and ReportStatistics posts it no more often than the reporting interval allows.
' IncCount and ReadStatistics change the table under objUsageLock.
Option Compare Text
Imports System.IO

Public Class UsageStats
    ''' <summary>
    ''' Column indexes into aryStats: column 0 is the row's year and each of the others is one
    ''' counter.
    ''' </summary>
    Public intUsixYear As Integer = 0
    Public intUsixConnectionTotal As Integer = 1
    Public intUsixConnectionCMS As Integer = 2
    Public intUsixConnectionRadio As Integer = 3
    Public intUsixIncomingRadio As Integer = 4
    Public intUsixOutgoingCMS As Integer = 5
    Public intUsixOutgoingRadio As Integer = 6
    Public intUsixOutgoingUser As Integer = 7
    Public intUsixConnectionSMTP As Integer = 8
    Public intUsixConnectionPOP As Integer = 9
    Public intUsixPoSync As Integer = 10
    'if you add a "column," update intUsixHighestColumnIndex!!!!
    Private intUsixHighestColumnIndex As Integer = 10
    ''' <summary>
    ''' Declared after intUsixHighestColumnIndex because field initializers run in order; VB array
    ''' bounds are inclusive, so this is 12 month rows by 11 columns.
    ''' </summary>
    Public aryStats(11, intUsixHighestColumnIndex) As Integer
    Private intReportingInterval As Integer = 20 'Report usage progressively (hours)
    ''' <summary>
    ''' Set whenever the table differs from what the .ini file holds; WriteStats writes only when it
    ''' is set.
    ''' </summary>
    Private blnDirty As Boolean = False
    ''' <summary>
    ''' Set when counts changed since the last post; ReportStatistics posts only when it is set or
    ''' 48 hours have passed.
    ''' </summary>
    Private blnNeedReport As Boolean = False
    ''' <summary>
    ''' ReadStatistics replaces this with the saved time; until then a fresh start holds off
    ''' reporting for the full interval.
    ''' </summary>
    Private dttLastReport As Date = Date.UtcNow
    Private objUsageLock As New Object

    Public Sub New()
        Dim intYear, intMonth As Integer
        intYear = Date.UtcNow.Year
        intMonth = Date.UtcNow.Month - 1

        'Set the year values - this year for every month before this month, last year for months since

        For intRowIndex As Integer = 0 To 11
            For intColIndex As Integer = 1 To intUsixHighestColumnIndex
                aryStats(intRowIndex, intColIndex) = 0
            Next

            ' intMonth is 0-based, so in April (month 4, index 3) rows 0 to 3 get this year and
            ' rows 4 to 11 get last year, as those months were last seen in the previous year.
            If intRowIndex <= intMonth Then
                aryStats(intRowIndex, intUsixYear) = intYear
            Else
                aryStats(intRowIndex, intUsixYear) = intYear - 1
            End If
        Next
    End Sub

    Public Sub ReadStatistics()

        If blnDirty Then Exit Sub   'Already done by constructor

        ' A default far in the past makes the first report due at once when no time was saved.
        dttLastReport = objINIFile.GetDateTime("Properties", "Last usage report", #1/1/1990#)

        Dim strCounts As String = objINIFile.GetString("Properties", "Message Counts", "")
        ' No saved counts: the constructor's zeros stay and are marked for saving and reporting.
        If strCounts = "" Then
            blnDirty = True
            blnNeedReport = True
            Exit Sub
        End If

        SyncLock objUsageLock
            ' Expected layout is twelve ';'-separated months, each 'year:count|count|...', as
            ' MakeUsageRecord(False) produces.
            Dim aryMonths() As String = strCounts.Split(";"c)
            If aryMonths.Count <> 12 Then
                Call Exception("[ReadStatistics] Bad registry entry.  Count = " & aryMonths.Count & " " & strCounts, False)
                blnDirty = True
                ' SyncLock is re-entrant on the same thread, so WriteStats can take objUsageLock
                ' again; it overwrites the bad entry with the current table.
                Call WriteStats()
                Exit Sub
            End If

            Dim intYear, intMonth As Integer
            intYear = Date.UtcNow.Year
            intMonth = Date.UtcNow.Month

            For i As Integer = 0 To 11
                ' parse this month's statistics
                Dim aryMonthParts() As String
                aryMonthParts = aryMonths(i).Split(":"c)

                If aryMonthParts.Count <> 2 Then
                    Exception("[ReadStatistics] Bad entries for month. " & strCounts, False)
                    blnDirty = True
                    WriteStats()
                    Exit Sub
                End If

                ' If this isn't the current year, zero counters
                If Convert.ToInt32(aryMonthParts(0)) <> aryStats(i, intUsixYear) Then
                    ' The saved year differs from the year the constructor gave this row, so the
                    ' saved counts belong to an older window and are dropped.
                    For j As Integer = 1 To intUsixHighestColumnIndex
                        aryStats(i, j) = 0
                    Next

                    If (i + 1) = intMonth Then aryStats(i, intUsixYear) = intYear
                    blnNeedReport = True
                    blnDirty = True
                Else
                    Dim aryMonthCounts() As String
                    aryMonthCounts = aryMonthParts(1).Split("|"c)

                    For j As Integer = 1 To intUsixHighestColumnIndex
                        ' Fewer saved counts than columns means the record has no value for the
                        ' later columns, so they start at zero. Setting blnDirty rewrites the
                        ' record at full width: a saved row of 9 counts gets column 10 = 0.
                        If j - 1 < aryMonthCounts.Count Then
                            aryStats(i, j) = Convert.ToInt32(aryMonthCounts(j - 1))
                        Else
                            ' New column.  Write it.
                            aryStats(i, j) = 0
                            blnDirty = True
                            blnNeedReport = True
                        End If
                    Next
                End If
            Next
        End SyncLock

        ' Save any columns added
        If blnDirty Then WriteStats()

        'We have some just read statistics since the app started. Report them now.
        ReportStatistics()
    End Sub

    Public Sub WriteStats()
        SyncLock objUsageLock   'Might be called from ReadStatistics
            If blnDirty Then
                ' write from each month out.
                Dim strNewReg As String = MakeUsageRecord(False)
                objINIFile.WriteString("Properties", "Message Counts", strNewReg)
                blnDirty = False
            End If
        End SyncLock
    End Sub


    Public Function GetValue(intMonth As Integer, intIndex As Integer) As Integer
        Return aryStats(intMonth, intIndex)
    End Function

    ''' <summary>
    ''' Returns True when no post is due or the post succeeded, and False when the Internet check
    ''' fails or the post returns an error.
    ''' </summary>
    Public Function ReportStatistics() As Boolean
        'Conditions
        'blnNeedReport and at least 20 hours waiting (perhaps less likely now the report doesn't have to be formally acknowledged)
        'blnNeedReport and at least two days since the last report

        Dim dblHoursSince As Double = (Date.UtcNow - dttLastReport).TotalHours
        ' Two days without a report forces one even when no counts changed.
        If dblHoursSince >= 48 Then blnNeedReport = True

        ' With the 20-hour interval, a pending report 10 hours after the last one returns True
        ' without posting; at 30 hours it goes on.
        If blnNeedReport = False Or dblHoursSince < intReportingInterval Then
            Return True
        End If

        ReportStatistics = FastInternetCheck(True)
        If Not ReportStatistics Then Exit Function

        ReportStatistics = True

        SyncLock objUsageLock   'Because we read objUsageLock data, and we update blnNeedReport
            ' Checked again under the lock, so a report another thread made while this one waited
            ' is not posted twice.
            If blnNeedReport = False Or (Date.UtcNow - dttLastReport).TotalHours < intReportingInterval Then Return True
            Dim strUsageRecord As String = MakeUsageRecord(True)
            Dim strError As String = objWL2KInterop.PostUsageRecord(strSiteCallsign, strPassword, "RMSRelayUsage", strUsageRecord)
            ' PostUsageRecord signals success with an empty string.
            If strError = "" Then
                RoutingLog("Successfully reported RMS Relay usage statistics to the Winlink system.", False)
            Else
                Exception("Error reporting usage statistics (have Internet=" & InternetAvailable(15).ToString & "): " & strError, False)
                ReportStatistics = False
            End If

            If UseSQLdatabase() And objSQLdatabase IsNot Nothing Then
                objSQLdatabase.SetNetworkParameter(strSiteCallsign, "RMSRelayUsage", strUsageRecord)
            End If

            ' Also reached after a failed post, so a failure waits for the next interval rather
            ' than retrying on every count.
            blnNeedReport = False
            dttLastReport = Date.UtcNow
            objINIFile.WriteDateTime("Properties", "Last usage report", dttLastReport)
            objINIFile.Flush()
        End SyncLock
    End Function

    Public Function MakeUsageRecord(blnAddServiceCodes As Boolean) As String
        Dim sw As New StringWriter
        For intRowIndex As Integer = 0 To 11
            If intRowIndex > 0 Then sw.Write(";")
            sw.Write(aryStats(intRowIndex, intUsixYear) & ":")

            For intColIndex As Integer = 1 To intUsixHighestColumnIndex
                If intColIndex > 1 Then sw.Write("|")
                sw.Write(aryStats(intRowIndex, intColIndex).ToString)
            Next
        Next

        If blnAddServiceCodes Then
            sw.Write("@")
            Dim blnFirst As Boolean = True
            ' Add the service codes
            For Each strSC As String In strServiceCodes.Split(" "c)
                If Not blnFirst Then sw.Write(";")
                sw.Write(strSC.Trim.ToUpper)
                blnFirst = False
            Next
        End If
        Return sw.ToString
    End Function

    ' If you add one, increment intUsixHighestColumnIndex!!
    ' User stations are "Send", the others are "Receive"
    Public Sub CountConnection()
        IncCount(intUsixConnectionTotal)
    End Sub

    Public Sub CountConnectionCMS()
        IncCount(intUsixConnectionCMS)
    End Sub

    Public Sub CountConnectionRadio()
        IncCount(intUsixConnectionRadio)
    End Sub

    Public Sub CountConnectionSMTP()
        IncCount(intUsixConnectionSMTP)
    End Sub

    Public Sub CountConnectionPOP()
        IncCount(intUsixConnectionPOP)
    End Sub

    Public Sub CountConnectionPoSyncOutgoing()
        IncCount(intUsixPoSync)
    End Sub

    Public Sub CountIncomingRadio()
        IncCount(intUsixIncomingRadio)
    End Sub

    Public Sub CountOutgoingCMS()
        IncCount(intUsixOutgoingCMS)
    End Sub

    Public Sub CountOutgoingRadio()
        IncCount(intUsixOutgoingRadio)
    End Sub

    Public Sub CountOutgoingUser()
        IncCount(intUsixOutgoingUser)
    End Sub

    Public Sub IncCount(intIndex As Integer)
        SyncLock objUsageLock
            Dim intYear, intMonth As Integer

            intYear = Date.UtcNow.Year
            intMonth = Date.UtcNow.Month - 1
            ' A current-month row still stamped with an older year holds last year's counts. All
            ' its columns are cleared and the row is restamped before counting, so the first count
            ' in a new January resets row 0.
            If intYear <> aryStats(intMonth, intUsixYear) Then
                ' Year cutover.
                For i As Integer = 0 To intUsixHighestColumnIndex
                    aryStats(intMonth, i) = 0
                Next
                aryStats(intMonth, intUsixYear) = intYear
                blnNeedReport = True
            End If

            ' Increment the requested counter
            aryStats(intMonth, intIndex) += 1
            blnDirty = True

            blnNeedReport = True
        End SyncLock    'sufficient only if we report

        ' Called after the lock is released; ReportStatistics takes objUsageLock itself and
        ' applies its own conditions again.
        If (Date.UtcNow - dttLastReport).TotalHours >= intReportingInterval Then ReportStatistics()
    End Sub
End Class
