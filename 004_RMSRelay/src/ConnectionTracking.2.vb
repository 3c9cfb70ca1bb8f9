' Tracks which RMS gateways and which radio frequencies are currently busy, based on connection
' events received over MQTT. CheckReports drains the reports queued by the MQTT receive handler,
' deserializes each one and routes it to connect or disconnect handling. That handling updates a
' callsign-to-start-time dictionary and a frequency-to-BusyFreqClass dictionary, both shared state
' guarded by objDicLock. The report queue is guarded by objQueueLock, which is always taken before
' objDicLock whenever both are held. A periodic expiry pass drops entries that stop being
' refreshed, and GetBusyRMS and GetBusyFrequencies return copied key lists. Option Compare Text
' makes the = string tests here case-insensitive, but dictionary keys and list lookups still
' compare case-sensitively.
Option Compare Text
Imports WinlinkInterop
Public Class ConnectionTracking
    ''' <summary>
    ''' Maps the base callsign of each busy gateway to the UTC time its first Connected event was
    ''' seen; a repeated Connected event does not move this time, so expiry counts from the first
    ''' one.
    ''' </summary>
    Private dicConnections As New Dictionary(Of String, Date)
    ''' <summary>
    ''' Busy frequencies keyed by the integer parsed from the event's frequency text; each entry
    ''' holds the gateways using it and the UTC time it was last marked busy.
    ''' </summary>
    Private dicBusyFreq As New Dictionary(Of Integer, BusyFreqClass)
    Private intMaxRMSConnectMinutes As Integer = 45 ' Busy RMS that is in a connection and hasn't heard anything for this long is cleared
    Private intMaxFreqConnectMinutes As Integer = 45 ' Busy frequency that hasn't reported for this long is cleared
    Private blnLogConnections As Boolean = False
    ''' <summary>
    ''' Longest durations seen so far, in minutes; they only ever increase, appear only in log
    ''' lines, and ExpireAllConnections does not reset them.
    ''' </summary>
    Private dblMaxDurationRMS As Double = 0
    Private dblMaxDurationFreq As Double = 0
    ''' <summary>
    ''' MinValue makes the first CheckReports call run the expiry pass at once.
    ''' </summary>
    Private dttLastExpireCheck As Date = Date.MinValue
    ''' <summary>
    ''' Starts at construction time, so if no report arrives, a reconnect is first attempted 30
    ''' minutes after start.
    ''' </summary>
    Private dttLastReport As Date = Date.UtcNow
    Private objDicLock As New Object
    '
    ' Get a list of busy RMS gateways
    '
    Public Function GetBusyRMS() As List(Of String)
        ' Copying the keys under the lock lets callers enumerate the result while events keep
        ' changing the dictionary.
        Dim lstBusy As New List(Of String)
        SyncLock objDicLock
            For Each kvp As KeyValuePair(Of String, Date) In dicConnections
                lstBusy.Add(kvp.Key)
            Next
        End SyncLock
        Return lstBusy
    End Function
    '
    ' Get a list of busy frequencies
    '
    Public Function GetBusyFrequencies() As List(Of Integer)
        Dim lstBusy As New List(Of Integer)
        SyncLock objDicLock
            For Each kvp As KeyValuePair(Of Integer, BusyFreqClass) In dicBusyFreq
                lstBusy.Add(kvp.Key)
            Next
        End SyncLock
        Return lstBusy
    End Function
    '
    ' Called periodically to process queued events
    '
    Public Sub CheckReports()
        Dim strDebug As String = "Check for new reports"
        Try
            ' Process everything in the queue
            SyncLock objQueueLock
                ' If ProcessConnection throws, control jumps to the Catch below, the lock is
                ' released and the remaining reports wait for the next call.
                While queMQTTreports.Count > 0
                    Dim objReport As MQTTreport = queMQTTreports.Dequeue
                    If objReport IsNot Nothing Then ProcessConnection(objReport)
                End While
            End SyncLock
            strDebug = "Check expired entries"
            ' Expiry runs at most once every 120 seconds, however often this is called.
            If (Date.UtcNow - dttLastExpireCheck).TotalSeconds >= 120 Then
                dttLastExpireCheck = Date.UtcNow
                ExpireConnections()
            End If
            strDebug = "Reconnect if no new connections"
            ' Over 30 minutes with no report is treated as a lost subscription; the timer is reset
            ' only when the internet check passes and a reconnect is made, so a failing check
            ' retries on every call.
            If (Date.UtcNow - dttLastReport).TotalMinutes > 30 Then
                If FastInternetCheck(True) Then
                    ConnectMQTTserver()
                    dttLastReport = Date.UtcNow
                End If
            End If
        Catch ex As Exception
            Exception("Exception in ConnectionTracking.CheckReports (" & strDebug & "): " & Err.Description, False)
        End Try
    End Sub
    '
    ' Process a Connection report
    '
    Private Sub ProcessConnection(ByVal objReport As MQTTreport)
        ' Any report counts as traffic for the reconnect timer, even one of another type or one
        ' that fails to deserialize.
        dttLastReport = Date.UtcNow
        Dim objEventReport As EventReport = JsonSerializer(Of EventReport).DeSerialize(objReport.Json)
        ' Only Trimode events change tracking; other types and other event names are ignored.
        If objEventReport.Type = "Trimode" Then
            If objEventReport.Event = "Connected" Then
                ProcessConnectionEvent(objEventReport)
            ElseIf objEventReport.Event = "Disconnected" Then
                ProcessDisconnection(objEventReport)
            End If
        End If
    End Sub
    '
    ' Process Connection event
    '
    Private Sub ProcessConnectionEvent(ByVal objEventReport As EventReport)
        Dim strCallsign As String = GetBaseCallsign(objEventReport.Callsign)
        SyncLock objDicLock
            If Not dicConnections.ContainsKey(strCallsign) Then
                dicConnections.Add(strCallsign, Date.UtcNow)
                If blnLogConnections Then
                    RoutingLog("-- Busy RMS: " & strCallsign & "  -- Num busy = " & dicConnections.Count.ToString, False)
                End If
            End If
            ' Runs on every Connected event, so a repeat event refreshes the frequency's timestamp
            ' even when the gateway is already listed.
            SetBusyFrequency(strCallsign, objEventReport.Frequency)
        End SyncLock
    End Sub
    '
    ' Mark a busy frequency
    '
    Public Sub SetBusyFrequency(ByVal strRMS As String, ByVal strFreq As String)
        ' Takes no lock itself; the call from ProcessConnectionEvent is made while objDicLock is
        ' held.
        Try
            ' Non-numeric text throws here, and the empty Catch then skips the rest of the call.
            Dim intFreq As Integer = Convert.ToInt32(strFreq)
            Dim strQuality As String = GetPropagationQuality(strRMS, intFreq)
            If strQuality <> "" Then
                Dim intQuality As Integer = Convert.ToInt32(strQuality)
                ' Worked example: quality 40 with a bias of 10 against a minimum of 50 gives 50 >=
                ' 50, so the frequency is marked busy; quality 39 would not be.
                If intQuality + intBusyFreqPropBias >= intMinPathQuality Then
                    ' Freq connection is good quality
                    Dim objBusy As BusyFreqClass
                    If dicBusyFreq.ContainsKey(intFreq) Then
                        objBusy = dicBusyFreq(intFreq)
                    Else
                        objBusy = New BusyFreqClass
                        dicBusyFreq.Add(intFreq, objBusy)
                    End If
                    objBusy.dttLastReport = Date.UtcNow
                    ' Each gateway appears once per frequency; this list comparison is
                    ' case-sensitive.
                    If Not objBusy.lstRMS.Contains(strRMS) Then objBusy.lstRMS.Add(strRMS)
                    If blnLogConnections Then
                        RoutingLog("-- Busy freq: " & strFreq & " (" & intQuality.ToString & ") for " & strRMS & "  -- Num busy = " & dicBusyFreq.Count.ToString, False)
                    End If
                End If
            End If
        Catch
            ' Bad Frequency
        End Try
    End Sub
    '
    ' Process Disconnection event
    '
    Private Sub ProcessDisconnection(ByVal objEventReport As EventReport)
        Dim strCallsign As String = GetBaseCallsign(objEventReport.Callsign)
        SyncLock objDicLock
            If dicConnections.ContainsKey(strCallsign) Then
                ' Busy RMS is freed
                Dim dblDuration As Double = (Date.UtcNow - dicConnections(strCallsign)).TotalMinutes
                dicConnections.Remove(strCallsign)
                If blnLogConnections Then
                    RoutingLog("-- Free RMS: " & strCallsign & " Duration = " & dblDuration.ToString("F1") & "  -- Num busy = " & dicConnections.Count.ToString, False)
                End If
                ' Maintain max duration of any RMS connection
                If dblDuration > dblMaxDurationRMS Then
                    dblMaxDurationRMS = dblDuration
                    If blnLogConnections Then
                        RoutingLog("** Max RMS duration = " & dblMaxDurationRMS.ToString("F1"), False)
                    End If
                End If
            End If
            ' Runs even when the gateway was not listed, for example after it expired, so its
            ' frequency entry can still be released.
            ClearBusyFrequency(strCallsign, objEventReport.Frequency)
        End SyncLock
    End Sub
    '
    ' Clear a busy frequency
    '
    Private Sub ClearBusyFrequency(ByVal strRMS As String, ByVal strFreq As String)
        Try
            Dim intFreq As Integer = Convert.ToInt32(strFreq)
            If dicBusyFreq.ContainsKey(intFreq) Then
                Dim objBusy As BusyFreqClass = dicBusyFreq(intFreq)
                If objBusy.lstRMS.Contains(strRMS) Then
                    objBusy.lstRMS.Remove(strRMS)
                    ' The frequency stays busy until every gateway listed on it has disconnected.
                    If objBusy.lstRMS.Count = 0 Then
                        ' Measures from the last time the frequency was marked busy, not from when
                        ' it first became busy: marked at 10:00 and again at 10:20, then cleared
                        ' at 10:30, gives 10 minutes.
                        Dim dblDuration As Double = (Date.UtcNow - objBusy.dttLastReport).TotalMinutes
                        dicBusyFreq.Remove(intFreq)
                        If blnLogConnections Then
                            RoutingLog("-- Clear freq: " & strFreq & " for " & strRMS & " Duration = " & dblDuration.ToString("F1") & "  -- Num busy = " & dicBusyFreq.Count.ToString, False)
                        End If
                        ' Maintain max duration of any busy frequency
                        If dblDuration > dblMaxDurationFreq Then
                            dblMaxDurationFreq = dblDuration
                            If blnLogConnections Then
                                RoutingLog("** Max frequency duration = " & dblMaxDurationFreq.ToString("F1"), False)
                            End If
                        End If
                    End If
                End If
            End If
        Catch

        End Try
    End Sub
    '
    ' Did we stop hearing of RMS and/or freq connections
    ' 
    Private Sub ExpireConnections()
        ' Keys are collected first and removed afterwards because a Dictionary cannot be changed
        ' while it is being enumerated.
        Dim lstExpires As New List(Of String)
        Dim dttNow As Date = Date.UtcNow
        SyncLock objDicLock
            ' Clear any gateway connections that haven't reported for a while
            For Each kvp As KeyValuePair(Of String, Date) In dicConnections
                Dim span As TimeSpan = dttNow - kvp.Value
                ' The test is strictly greater: with the 45-minute limit, an entry from 10:00
                ' survives a check at 10:45 and is removed at the first check after that.
                If span.TotalMinutes > intMaxRMSConnectMinutes Then
                    lstExpires.Add(kvp.Key)
                End If
            Next
            For Each strKey As String In lstExpires
                Try
                    dicConnections.Remove(strKey)
                    If blnLogConnections Then
                        RoutingLog("-- Expire RMS: " & strKey & "  -- Num busy = " & dicConnections.Count.ToString, False)
                    End If
                Catch
                End Try
            Next
            ' Clear frequency connections that haven't been reported for a while
            Dim lstExpiredFreq As New List(Of Integer)
            ' A frequency expires on its own last-marked time, regardless of whether its gateways
            ' are still in dicConnections.
            For Each kvp As KeyValuePair(Of Integer, Globals.BusyFreqClass) In dicBusyFreq
                Dim span As TimeSpan = dttNow - kvp.Value.dttLastReport
                If span.TotalMinutes > intMaxFreqConnectMinutes Then
                    lstExpiredFreq.Add(kvp.Key)
                End If
            Next
            For Each intKey As Integer In lstExpiredFreq
                dicBusyFreq.Remove(intKey)
                If blnLogConnections Then
                    RoutingLog("-- Expire Frequency: " & intKey.ToString & "  -- Num busy = " & dicBusyFreq.Count.ToString, False)
                End If
            Next
        End SyncLock
    End Sub
    '
    ' Expire all connections - for when we have lost connection to the MQTT server
    '
    Public Sub ExpireAllConnections()

        ' Clears both tables under the same lock the event handlers use, so no event is applied to
        ' one table but not the other.
        SyncLock objDicLock
            dicConnections.Clear()
            dicBusyFreq.Clear()
        End SyncLock

    End Sub

End Class
