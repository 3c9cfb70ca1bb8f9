Option Compare Text

''' <summary>
''' Keeps two tables in memory: busy gateways keyed by base callsign, and busy frequencies, each
''' holding the gateways heard on it. The tables are filled from MQTT reports that CheckReports
''' takes off a shared queue in batches. Each report goes through ProcessConnection, which hands
''' history reports to Globals and routes Trimode connect and disconnect events to the add and
''' remove paths. CheckReports also expires stale entries every two minutes and reconnects to the
''' broker after thirty minutes without a report. Every access to either table is guarded by
''' objDicLock, so readers get copies taken under the lock.
''' </summary>
Public Class ConnectionTracking
    ''' <summary>
    ''' Maps base callsign to the UTC time of its first Connected report; a repeated connect does
    ''' not refresh it, so expiry and duration count from the first one.
    ''' </summary>
    Private dicConnections As New Dictionary(Of String, Date)
    ''' <summary>
    ''' Maps frequency to the gateways connected on it, plus the time of the latest connect seen on
    ''' that frequency.
    ''' </summary>
    Private dicBusyFreq As New Dictionary(Of Integer, BusyFreqClass)
    Private intMaxRMSConnectMinutes As Integer = 45         ' How long might an RMS remain busy if no disconnect is received?
    ''' <summary>
    ''' Measured from the latest connect on a frequency rather than the first, so a frequency with
    ''' ongoing activity stays busy longer than any one gateway.
    ''' </summary>
    Private intMaxFreqConnectMinutes As Integer = 45
    Private blnLogConnections As Boolean = False            ' Log connections and disconnections (for debugging)
    ''' <summary>
    ''' Longest durations seen so far, kept only for the debug log.
    ''' </summary>
    Private dblMaxDurationRMS As Double = 0
    Private dblMaxDurationFreq As Double = 0

    ''' <summary>
    ''' Nothing is Date.MinValue, so the first CheckReports call always runs an expiry pass.
    ''' </summary>
    Private dttLastExpireCheck As Date = Nothing
    ''' <summary>
    ''' Starts at construction time, so the reconnect check waits thirty minutes after startup
    ''' before it can fire.
    ''' </summary>
    Private dttLastReport As Date = Date.UtcNow
    ''' <summary>
    ''' Guards both dictionaries; the callers of ClearBusyFrequency must already hold it.
    ''' </summary>
    Private objDicLock As New Object
    ''' <summary>
    ''' Caps the work per call so a flooded queue cannot hold the caller for long; the remaining
    ''' reports wait for later calls.
    ''' </summary>
    Private Const intMaxMqttReportsPerCheck As Integer = 100
    Private Const intInvalidReportLogIntervalSeconds As Integer = 60
    ''' <summary>
    ''' Starts at Date.MinValue so the very first invalid report is always logged.
    ''' </summary>
    Private dttLastInvalidReportLog As Date = Nothing
    Private intSuppressedInvalidReportLogs As Integer = 0

    Public Function GetBusyRMS() As List(Of String)
        Dim lstReturn As New List(Of String)

        ' Copy the list of busy RMS gateways
        SyncLock objDicLock
            ' A copy is returned so callers can enumerate it while reports keep changing the
            ' dictionary.
            For Each kvp As KeyValuePair(Of String, Date) In dicConnections
                lstReturn.Add(kvp.Key)
            Next
        End SyncLock

        Return lstReturn
    End Function

    Public Function GetBusyFrequencies() As List(Of Integer)
        Dim lstReturn As New List(Of Integer)

        ' Copy the list of busy frequencies
        SyncLock objDicLock
            For Each kvp As KeyValuePair(Of Integer, BusyFreqClass) In dicBusyFreq
                lstReturn.Add(kvp.Key)
            Next
        End SyncLock

        Return lstReturn
    End Function

    Public Sub CheckReports()
        Dim strStep As String = "Check for new reports"

        Try
            ' Stops early once the queue is empty, so an idle call costs one locked check.
            For intReportCount As Integer = 0 To intMaxMqttReportsPerCheck - 1
                Dim objReport As MQTTreport = Nothing
                Dim blnReportFound As Boolean = False

                ' Get the next available report from the queue
                SyncLock objQueueLock
                    If queMQTTreports.Count > 0 Then
                        ' Only the dequeue is done under the queue lock; processing happens
                        ' outside it, so producers are not blocked while a report is parsed.
                        objReport = DirectCast(queMQTTreports.Dequeue, MQTTreport)
                        blnReportFound = True
                    End If
                End SyncLock

                If Not blnReportFound Then Exit For

                ' And process it if found
                If objReport IsNot Nothing Then
                    Try
                        ProcessConnection(objReport)
                    Catch ex As Exception
                        ' A bad report is logged through the rate limiter and the loop goes on, so
                        ' one malformed message does not drop the rest of the batch.
                        LogInvalidMqttReport(objReport.Topic, ex.Message)
                    End Try
                End If
            Next

            strStep = "Check expired entries"
            ' Example: if the last pass was at 10:00:00, a call at 10:01:59 skips expiry and a
            ' call at 10:02:00 runs it.
            If (Date.UtcNow - dttLastExpireCheck).TotalSeconds >= 120 Then
                dttLastExpireCheck = Date.UtcNow
                ExpireConnections()
            End If

            strStep = "Reconnect if no new connections"
            If (Date.UtcNow - dttLastReport).TotalMinutes > 30 Then
                If FastInternetCheck(True) Then
                    ' Reconnects only when the internet check passes and the broker is not
                    ' connected; if it reports connected, dttLastReport is left unchanged and this
                    ' check runs again on the next call.
                    If Not MQTTconnected() Then
                        ConnectMQTTserver()
                        dttLastReport = Date.UtcNow     ' Avoid repeated reconnects
                    End If
                End If
            End If
        Catch
            Globals.Exception("Exception in ConnectionTracking.CheckReports (" & strStep & "): " & Err.Description, False)
        End Try
    End Sub

    Private Sub LogInvalidMqttReport(ByVal strTopic As String, ByVal strError As String)
        ' Congested or malformed MQTT topics can contain a large volume of invalid reports. Suppress repeated details
        ' between periodic logs so the tracker keeps processing normally without flooding the immediate log.
        Dim dttNow As Date = Date.UtcNow

        ' Example: invalid reports at 0s, 10s, 20s and 30s log the first and count three, and one
        ' at 65s is logged with "(suppressed 3 similar reports)".
        If (dttNow - dttLastInvalidReportLog).TotalSeconds < intInvalidReportLogIntervalSeconds Then
            ' Capped so a sustained flood cannot overflow the counter.
            If intSuppressedInvalidReportLogs < Integer.MaxValue Then intSuppressedInvalidReportLogs += 1
            Exit Sub
        End If

        ' Log the first invalid report after the interval, including how many similar reports were suppressed and
        ' starting a new quiet interval for any following invalid reports.
        Dim strSuppressed As String = ""

        If intSuppressedInvalidReportLogs > 0 Then
            strSuppressed = " (suppressed " & intSuppressedInvalidReportLogs.ToString & " similar reports)"
        End If

        Globals.Exception("Ignored invalid MQTT report on topic " & strTopic & ": " & strError & strSuppressed, False)

        dttLastInvalidReportLog = dttNow
        intSuppressedInvalidReportLogs = 0
    End Sub

    Private Sub ProcessConnection(ByVal objReport As MQTTreport)
        ' Set before parsing, so even reports that fail to deserialize keep the reconnect timer
        ' from firing.
        dttLastReport = Date.UtcNow     ' Set the time of last report (whether RMSHistory or single event)

        ' Under Option Compare Text this and the Action, Type and Event tests below ignore case.
        If objReport.Topic = "winlink/programs/relay" Then
            ' RMSHistory report
            Dim objRelayReport As WinlinkMQTT.RelayReport = WinlinkInterop.JsonSerializer(Of WinlinkMQTT.RelayReport).DeSerialize(objReport.Json)

            If objRelayReport IsNot Nothing Then
                If objRelayReport.Action = "RMSHistory" Then
                    Globals.UpdateRmsHistory(objRelayReport)
                End If
            End If
        Else
            ' Event report
            Dim objEventReport As EventReport = WinlinkInterop.JsonSerializer(Of EventReport).DeSerialize(objReport.Json)

            If objEventReport IsNot Nothing Then
                ' Only Trimode events affect the busy tables; other types and events are parsed
                ' and dropped.
                If objEventReport.Type = "Trimode" Then
                    If objEventReport.Event = "Connected" Then
                        ProcessConnectionEvent(objEventReport)
                    ElseIf objEventReport.Event = "Disconnected" Then
                        ProcessDisconnection(objEventReport)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ProcessConnectionEvent(ByVal objEventReport As EventReport)
        ' Ignore oversize brokered callsigns.
        If objEventReport Is Nothing OrElse Not IsValidCallsign(objEventReport.Callsign) Then Exit Sub

        ' Different callsigns that reduce to the same base share one entry, so a connect under one
        ' variant and a disconnect under another still match.
        Dim strBaseCallsign As String = GetBaseCallsign(objEventReport.Callsign)

        ' Only track the non specific callsign
        SyncLock objDicLock
            ' Add or update the event
            If Not dicConnections.ContainsKey(strBaseCallsign) Then
                dicConnections.Add(strBaseCallsign, Date.UtcNow)

                If blnLogConnections Then RoutingLog("-- Busy RMS: " & strBaseCallsign & "  -- Num busy = " & dicConnections.Count.ToString, False)
            End If

            ' Add to the Busy frequencies list
            SetBusyFrequency(strBaseCallsign, objEventReport.Frequency)
        End SyncLock
    End Sub

    Public Sub SetBusyFrequency(ByVal strRMS As String, ByVal strFreq As String)
        Try
            ' A non-numeric string throws and is logged in the Catch below; a null string converts
            ' to 0.
            Dim intFreq As Integer = Convert.ToInt32(strFreq)
            Dim strPropQuality As String = GetPropagationQuality(strRMS, intFreq)

            If strPropQuality <> "" Then                ' Will be nothing if not found
                ' Only mark a frequency as busy if RMS is not available on that frequency (consider path quality)
                Dim intPropQuality As Integer = Convert.ToInt32(strPropQuality)

                ' Example: with a quality of 40, a bias of 10 and a minimum of 50, 40 + 10 >= 50
                ' marks the frequency busy, while a quality of 39 leaves it untouched. A gateway
                ' with no propagation entry never marks a frequency.
                If intPropQuality + intBusyFreqPropBias >= intMinPathQuality Then
                    SyncLock objDicLock
                        ' Add or obtain a BusyFreq entry
                        Dim objBusyFreq As BusyFreqClass

                        If dicBusyFreq.ContainsKey(intFreq) Then
                            objBusyFreq = dicBusyFreq(intFreq)
                        Else
                            objBusyFreq = New BusyFreqClass
                            dicBusyFreq.Add(intFreq, objBusyFreq)
                        End If

                        ' Refreshed on every connect; ClearBusyFrequency and ExpireConnections
                        ' measure from this time.
                        objBusyFreq.dttLastReport = Date.UtcNow

                        ' Add the RMS to the list if not already there
                        If Not objBusyFreq.lstRMS.Contains(strRMS) Then objBusyFreq.lstRMS.Add(strRMS)

                        If blnLogConnections Then RoutingLog("-- Busy freq: " & strFreq & " (" & intPropQuality.ToString & ") for " & strRMS & "  -- Num busy = " & dicBusyFreq.Count.ToString, False)
                    End SyncLock
                End If
            End If
        Catch
            Globals.Exception("SetBusyFrequency exception: " & Err.Description, False)
        End Try
    End Sub

    Private Sub ProcessDisconnection(ByVal objEventReport As EventReport)
        ' Ignore oversize brokered callsigns.
        If objEventReport Is Nothing OrElse Not IsValidCallsign(objEventReport.Callsign) Then Exit Sub

        Dim strBaseCallsign As String = GetBaseCallsign(objEventReport.Callsign)

        ' Only track the non specific callsign
        SyncLock objDicLock
            Dim dblDuration As Double

            ' Remove from the Busy RMS list
            If dicConnections.ContainsKey(strBaseCallsign) Then
                ' Counts from the first Connected report, because dicConnections is never
                ' refreshed.
                dblDuration = (Date.UtcNow - dicConnections(strBaseCallsign)).TotalMinutes
                dicConnections.Remove(strBaseCallsign)

                If blnLogConnections Then RoutingLog("-- Free RMS: " & strBaseCallsign & " Duration = " & dblDuration.ToString("F1") & "  -- Num busy = " & dicConnections.Count.ToString, False)

                If dblDuration > dblMaxDurationRMS Then
                    dblMaxDurationRMS = dblDuration

                    If blnLogConnections Then RoutingLog("** Max RMS duration = " & dblMaxDurationRMS.ToString("F1"), False)
                End If
            End If

            ' Remove from the Busy frequencies list
            ClearBusyFrequency(strBaseCallsign, objEventReport.Frequency)
        End SyncLock
    End Sub

    Private Sub ClearBusyFrequency(ByVal strRMS As String, ByVal strFreq As String)
        Try
            ' Does no locking of its own; it relies on ProcessDisconnection holding objDicLock.
            Dim intFreq As Integer = Convert.ToInt32(strFreq)

            ' Update or remove the BusyFreq entry
            If dicBusyFreq.ContainsKey(intFreq) Then
                Dim objBusyFreq As BusyFreqClass = dicBusyFreq(intFreq)
                Dim dblDuration As Double

                ' Remove the RMS from the list if present
                If objBusyFreq.lstRMS.Contains(strRMS) Then
                    ' A gateway that disconnects on a frequency it was never added to, for example
                    ' one with poor path quality, leaves the entry unchanged.
                    objBusyFreq.lstRMS.Remove(strRMS)

                    ' If no more RMSs on this frequency, remove the busy freq. entry
                    If objBusyFreq.lstRMS.Count = 0 Then
                        ' Measured from the latest connect on the frequency, so this can be
                        ' shorter than the full busy time.
                        dblDuration = (Date.UtcNow - objBusyFreq.dttLastReport).TotalMinutes
                        ' The entry is removed only when its last gateway leaves; earlier
                        ' disconnects just shrink the list.
                        dicBusyFreq.Remove(intFreq)

                        If blnLogConnections Then RoutingLog("-- Clear freq: " & strFreq & " for " & strRMS & " Duration = " & dblDuration.ToString("F1") & "  -- Num busy = " & dicBusyFreq.Count.ToString, False)

                        If dblDuration > dblMaxDurationFreq Then
                            dblMaxDurationFreq = dblDuration

                            If blnLogConnections Then RoutingLog("** Max frequency duration = " & dblMaxDurationFreq.ToString("F1"), False)
                        End If
                    End If
                End If
            End If
        Catch
            Globals.Exception("ClearBusyFrequency exception: " & Err.Description, False)
        End Try
    End Sub

    Private Sub ExpireConnections()
        Dim lstExpiredRMS As New List(Of String)
        ' One timestamp is used for every comparison so all entries are judged against the same
        ' moment.
        Dim dttNow As Date = Date.UtcNow

        SyncLock objDicLock
            ' Check if each busy RMS has expired
            For Each kvp As KeyValuePair(Of String, Date) In dicConnections
                ' Example: with a 45 minute limit, a gateway marked busy at 10:00 survives a check
                ' at 10:45 and is removed at 10:46.
                If (dttNow - kvp.Value).TotalMinutes > intMaxRMSConnectMinutes Then
                    lstExpiredRMS.Add(kvp.Key)
                End If
            Next

            ' And remove any that have expired
            For Each strRMS As String In lstExpiredRMS
                Try
                    dicConnections.Remove(strRMS)

                    If blnLogConnections Then RoutingLog("-- Expire RMS: " & strRMS & "  -- Num busy = " & dicConnections.Count.ToString, False)
                Catch
                    Globals.Exception("ExpireConnections Remove exception: " & Err.Description, False)
                End Try
            Next

            ' Check if each busy freq has expired
            Dim lstExpireFreq As New List(Of Integer)

            For Each kvp As KeyValuePair(Of Integer, BusyFreqClass) In dicBusyFreq
                If (dttNow - kvp.Value.dttLastReport).TotalMinutes > intMaxFreqConnectMinutes Then
                    lstExpireFreq.Add(kvp.Key)
                End If
            Next

            ' And remove any that have expired
            For Each intFreq As Integer In lstExpireFreq
                ' The whole entry goes at once, whatever gateways are still listed on it.
                dicBusyFreq.Remove(intFreq)

                If blnLogConnections Then RoutingLog("-- Expire Frequency: " & intFreq.ToString & "  -- Num busy = " & dicBusyFreq.Count.ToString, False)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears only the busy tables; the maximum durations and the expiry, report and invalid-report
    ''' timers keep their values.
    ''' </summary>
    Public Sub ExpireAllConnections()
        SyncLock objDicLock
            dicConnections.Clear()
            dicBusyFreq.Clear()
        End SyncLock
    End Sub
End Class
