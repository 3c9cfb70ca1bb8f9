Partial Public Module Globals

#Region "Log files"

    ''' <summary>
    ''' One line waiting for the log-entry thread. strLog is the file name relative to
    ''' strExecutionDirectory without the date, e.g. "Logs\Routing"; the date comes from dttTime.
    ''' </summary>
    Private Class LogEntry
        Public strLog As String
        Public dttTime As Date
        Public strText As String
    End Class

    ''' <summary>
    ''' Set by StopLogEntryThread. From then on QueueLogEntry writes each entry at once, so the
    ''' lines logged while the program closes still reach their files.
    ''' </summary>
    Private intLogEntryThreadStopped As Integer = 0
    Private intStopLogEntryThread As Integer = 0

    ''' <summary>
    ''' Logs an error to "Exceptions\Exceptions yyyyMMdd.log". The entry is queued for the
    ''' log-entry thread like every other log; blnWriteNow writes it to the file at once on the
    ''' calling thread instead.
    ''' </summary>
    Public Sub Exception(ByVal strText As String, Optional ByVal blnWriteNow As Boolean = False)
        Dim objEntry As LogEntry = NewLogEntry("Exceptions\Exceptions", strText)
        If blnWriteNow OrElse ReadInterlockedBoolean(intLogEntryThreadStopped) Then
            WriteLogEntries(New List(Of LogEntry) From {objEntry})
        Else
            queLogEntry.Enqueue(objEntry)
        End If
    End Sub

    ''' <summary>
    ''' Written only while DebugLog is set in the ini section "Main".
    ''' </summary>
    Public Sub DebugLog(ByVal strText As String)
        If blnDebugLog Then QueueLogEntry("Logs\Debug", strText)
    End Sub

    ''' <summary>
    ''' Written only while DebugRouting is set in the ini section "Main"; Main_Load deletes the day's
    ''' "DebugRouting yyyyMMdd.log" when it starts with the setting on.
    ''' </summary>
    Public Sub DebugRouting(ByVal strText As String)
        If blnDebugRouting Then QueueLogEntry("Logs\DebugRouting", strText)
    End Sub

    ''' <summary>
    ''' The "User Sessions" log that the main window's session-log menu lists.
    ''' </summary>
    Public Sub UserSessionLog(ByVal strText As String)
        QueueLogEntry("Logs\User Sessions", strText)
    End Sub

    ''' <summary>
    ''' The callers test their own trace switches before calling.
    ''' </summary>
    Public Sub SmtpLog(ByVal strText As String)
        QueueLogEntry("Logs\SMTP", strText)
    End Sub

    Public Sub PopLog(ByVal strText As String)
        QueueLogEntry("Logs\POP3", strText)
    End Sub

    ''' <summary>
    ''' Takes the arguments of MessageTrace.TraceEvent. The event is written to the local
    ''' "Events" log and handed to the message trace as well.
    ''' </summary>
    Public Sub EventLog(ByVal strMID As String, ByVal strEvent As String, ByVal strDescription As String, Optional ByVal strRMSOriginator As String = "", Optional ByVal strMPS As String = "", Optional ByVal strFailingRMS As String = "", Optional ByVal strSubject As String = "", Optional ByVal strSender As String = "", Optional ByVal intUncompressedSize As Integer = 0, Optional ByVal intCompressedSize As Integer = 0)
        Dim strText As String = strEvent & ": " & strDescription
        If strMID <> "" Then strText &= " MID=" & strMID
        If strRMSOriginator <> "" Then strText &= " Originator=" & strRMSOriginator
        If strMPS <> "" Then strText &= " MPS=" & strMPS
        If strFailingRMS <> "" Then strText &= " FailingRMS=" & strFailingRMS
        If strSender <> "" Then strText &= " Sender=" & strSender
        If strSubject <> "" Then strText &= " Subject=" & strSubject
        If intUncompressedSize <> 0 Or intCompressedSize <> 0 Then strText &= " Size=" & intUncompressedSize.ToString & "/" & intCompressedSize.ToString
        QueueLogEntry("Logs\Events", strText)

        If objMessageTrace IsNot Nothing Then
            objMessageTrace.TraceEvent(strMID, strEvent, strDescription, strRMSOriginator, strMPS, strFailingRMS, strSubject, strSender, intUncompressedSize, intCompressedSize)
        End If
    End Sub

    ''' <summary>
    ''' strLog names the file relative to strExecutionDirectory, without date and extension: the
    ''' entry goes to strExecutionDirectory &amp; strLog &amp; " yyyyMMdd.log" (UTC date of the call),
    ''' e.g. "Logs\Routing" gives Logs\Routing 20240131.log. Each line starts with the UTC time; an
    ''' empty text writes an empty line. Entries wait in queLogEntry until the log-entry thread runs.
    ''' </summary>
    Public Sub QueueLogEntry(ByVal strLog As String, ByVal strText As String)
        Dim objEntry As LogEntry = NewLogEntry(strLog, strText)
        If ReadInterlockedBoolean(intLogEntryThreadStopped) Then
            WriteLogEntries(New List(Of LogEntry) From {objEntry})
        Else
            queLogEntry.Enqueue(objEntry)
        End If
    End Sub

    Public Sub StartLogEntryThread()
        If thrLogEntry IsNot Nothing AndAlso thrLogEntry.IsAlive Then Exit Sub

        WriteInterlockedBoolean(intStopLogEntryThread, False)
        WriteInterlockedBoolean(intLogEntryThreadStopped, False)
        thrLogEntry = New System.Threading.Thread(AddressOf LogEntryThread)
        thrLogEntry.IsBackground = True
        thrLogEntry.Priority = System.Threading.ThreadPriority.BelowNormal
        thrLogEntry.Start()
    End Sub

    ''' <summary>
    ''' Waits up to intWaitSeconds for the thread to write what is queued, then writes whatever is
    ''' left itself (the thread may already have been killed) and switches to direct writing.
    ''' </summary>
    Public Sub StopLogEntryThread(Optional ByVal intWaitSeconds As Integer = 5)
        WriteInterlockedBoolean(intStopLogEntryThread, True)
        Try
            If thrLogEntry IsNot Nothing AndAlso thrLogEntry.IsAlive Then thrLogEntry.Join(intWaitSeconds * 1000)
        Catch
        End Try
        thrLogEntry = Nothing
        WriteInterlockedBoolean(intLogEntryThreadStopped, True)
        WriteQueuedLogEntries()
    End Sub

    Private Sub LogEntryThread()
        Try
            Do While Not ReadInterlockedBoolean(intStopLogEntryThread)
                WriteQueuedLogEntries()
                System.Threading.Thread.Sleep(250)
            Loop
            WriteQueuedLogEntries()
        Catch ex As System.Threading.ThreadAbortException
        End Try
    End Sub

    Private Function NewLogEntry(ByVal strLog As String, ByVal strText As String) As LogEntry
        Dim objEntry As New LogEntry
        objEntry.strLog = strLog
        objEntry.dttTime = Date.UtcNow
        objEntry.strText = If(strText, "")
        Return objEntry
    End Function

    Private Sub WriteQueuedLogEntries()
        Dim lstEntries As New List(Of LogEntry)
        SyncLock queLogEntry.SyncRoot
            Do While queLogEntry.Count > 0
                lstEntries.Add(DirectCast(queLogEntry.Dequeue(), LogEntry))
            Loop
        End SyncLock
        If lstEntries.Count > 0 Then WriteLogEntries(lstEntries)
    End Sub

    ''' <summary>
    ''' Appends the entries to their files under objLogLock, one write per file, creating the
    ''' folder when needed. A file that cannot be written loses its lines (there is no log left
    ''' to report that in).
    ''' </summary>
    Private Sub WriteLogEntries(ByVal lstEntries As List(Of LogEntry))
        Dim dicFiles As New Dictionary(Of String, StringBuilder)
        Dim dicFolders As New Dictionary(Of String, String)
        For Each objEntry As LogEntry In lstEntries
            Dim strFile As String = strExecutionDirectory & objEntry.strLog & " " & objEntry.dttTime.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & ".log"
            If Not dicFiles.ContainsKey(strFile) Then
                dicFiles.Add(strFile, New StringBuilder)
                ' The folder is the part of strLog before its last backslash, e.g. "Logs\".
                dicFolders.Add(strFile, strExecutionDirectory & objEntry.strLog.Substring(0, objEntry.strLog.LastIndexOf("\"c) + 1))
            End If
            If objEntry.strText = "" Then
                dicFiles(strFile).Append(vbCrLf)
            Else
                dicFiles(strFile).Append(objEntry.dttTime.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " " & objEntry.strText & vbCrLf)
            End If
        Next

        SyncLock objLogLock
            For Each kvp As KeyValuePair(Of String, StringBuilder) In dicFiles
                Try
                    If Not Directory.Exists(dicFolders(kvp.Key)) Then Directory.CreateDirectory(dicFolders(kvp.Key))
                    File.AppendAllText(kvp.Key, kvp.Value.ToString)
                Catch ex As System.Exception
                    Debug.WriteLine("[WriteLogEntries] " & kvp.Key & ": " & ex.Message)
                End Try
            Next
        End SyncLock
    End Sub

#End Region

#Region "Reports"

    ''' <summary>
    ''' Reports a relay event on the broker topic "winlink/programs/event" as JSON, in the shape
    ''' ConnectionTracking reads from that topic (Type, Event, Callsign, Frequency) plus the other
    ''' arguments. strCallsign is the station the event is about, strPath the RMS path and
    ''' strDestination the destination RMS or MPS.
    ''' </summary>
    Public Sub ReportEvent(ByVal strEvent As String, ByVal strMessageId As String, ByVal strCallsign As String, ByVal strPath As String, ByVal strDestination As String, ByVal strDetails As String, Optional ByVal strFrequency As String = "", Optional ByVal strMode As String = "", Optional ByVal strConnectionAttemptID As String = "", Optional ByVal strRouteDecisionID As String = "")
        Dim dicReport As Dictionary(Of String, Object) = NewReport(strEvent)
        dicReport.Add("Callsign", If(strCallsign, ""))
        dicReport.Add("Frequency", If(strFrequency, ""))
        dicReport.Add("MessageId", If(strMessageId, ""))
        dicReport.Add("Path", If(strPath, ""))
        dicReport.Add("Destination", If(strDestination, ""))
        dicReport.Add("Details", If(strDetails, ""))
        dicReport.Add("Mode", If(strMode, ""))
        dicReport.Add("ConnectionAttemptID", If(strConnectionAttemptID, ""))
        dicReport.Add("RouteDecisionID", If(strRouteDecisionID, ""))
        PublishReport("event", dicReport)
    End Sub

    ''' <summary>
    ''' Reports an exception the same way as ReportEvent, with strType as the event name.
    ''' </summary>
    Public Sub ReportException(ByVal strType As String, ByVal strMessage As String, ByVal strStackTrace As String, ByVal strContext As String)
        Dim dicReport As Dictionary(Of String, Object) = NewReport(strType)
        dicReport.Add("Details", If(strMessage, ""))
        dicReport.Add("StackTrace", If(strStackTrace, ""))
        dicReport.Add("Context", If(strContext, ""))
        PublishReport("event", dicReport)
    End Sub

    Private Function NewReport(ByVal strEvent As String) As Dictionary(Of String, Object)
        Dim dicReport As New Dictionary(Of String, Object)
        dicReport.Add("Type", "RMS Relay")
        dicReport.Add("Event", If(strEvent, ""))
        dicReport.Add("Station", If(strSiteCallsign, ""))
        dicReport.Add("Version", strProductVersion)
        dicReport.Add("Sequence", System.Threading.Interlocked.Increment(intEventSequence))
        dicReport.Add("Timestamp", FormatNetTime())
        Return dicReport
    End Function

    ''' <summary>
    ''' Publishes at once when the broker is connected. Otherwise, or when publishing fails, the
    ''' report is stored with LogRelayEvent, and SendPendingMQTTEvents publishes it later.
    ''' </summary>
    Private Sub PublishReport(ByVal strReportType As String, ByVal dicReport As Dictionary(Of String, Object))
        If Not blnLogViaMQTT Then Exit Sub
        Try
            Dim strJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(dicReport)
            Dim strResult As String = "Not connected to MQTT server"
            If MQTTconnected() Then strResult = objMQTT.Publish("winlink/programs/" & strReportType, strJson)
            If strResult <> "" AndAlso objLocalDatabase IsNot Nothing Then objLocalDatabase.LogRelayEvent(strReportType, strJson)
        Catch ex As System.Exception
            Exception("[PublishReport] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a message box through the main window's display queue, so the calling thread does not
    ''' wait for it. Before the main window exists the message is only logged.
    ''' </summary>
    Public Sub DisplayMessage(ByVal strText As String, ByVal strCaption As String, ByVal enmButtons As MessageBoxButtons, ByVal enmIcon As MessageBoxIcon, ByVal enmDefaultButton As MessageBoxDefaultButton, ByVal enmOptions As MessageBoxOptions)
        Try
            If objMain Is Nothing OrElse Not objMain.IsHandleCreated Then
                Exception("[DisplayMessage] No main window for: " & strCaption & ": " & strText, False)
                Exit Sub
            End If
            Dim objEntry As New MessageEntry
            objEntry.Text = strText
            objEntry.Caption = strCaption
            objEntry.Buttons = enmButtons
            objEntry.Icon = enmIcon
            objEntry.DefaultButton = enmDefaultButton
            objEntry.Options = enmOptions
            objMain.MainDisplayMessage(objEntry)
        Catch ex As System.Exception
            Exception("[DisplayMessage] " & ex.Message, False)
        End Try
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' The GetPropertiesData functions read the ini section "Properties", the same keys other code
    ''' reads with objINIFile.GetString("Properties", ...). A key that is not there yet is written
    ''' with the default, so the file shows every setting in use. A missing or empty value gives
    ''' strDefault.
    ''' </summary>
    Public Function GetPropertiesDataString(ByVal strKey As String, ByVal strDefault As String) As String
        Try
            If objINIFile Is Nothing Then Return strDefault
            SyncLock objSavePropertiesLock
                If Not objINIFile.ParameterExists("Properties", strKey) Then objINIFile.WriteString("Properties", strKey, strDefault)
            End SyncLock
            Return objINIFile.GetString("Properties", strKey, strDefault)
        Catch ex As System.Exception
            Exception("[GetPropertiesDataString] " & strKey & ": " & ex.Message, False)
            Return strDefault
        End Try
    End Function

    ''' <summary>
    ''' A value that is not a whole number gives intDefault (INIFile.GetInteger).
    ''' </summary>
    Public Function GetPropertiesDataInteger(ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Try
            If objINIFile Is Nothing Then Return intDefault
            SyncLock objSavePropertiesLock
                If Not objINIFile.ParameterExists("Properties", strKey) Then objINIFile.WriteInteger("Properties", strKey, intDefault)
            End SyncLock
            Return objINIFile.GetInteger("Properties", strKey, intDefault)
        Catch ex As System.Exception
            Exception("[GetPropertiesDataInteger] " & strKey & ": " & ex.Message, False)
            Return intDefault
        End Try
    End Function

    ''' <summary>
    ''' A value that is not True/False (or a number) gives blnDefault (INIFile.GetBoolean).
    ''' </summary>
    Public Function GetPropertiesDataBoolean(ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Try
            If objINIFile Is Nothing Then Return blnDefault
            SyncLock objSavePropertiesLock
                If Not objINIFile.ParameterExists("Properties", strKey) Then objINIFile.WriteBoolean("Properties", strKey, blnDefault)
            End SyncLock
            Return objINIFile.GetBoolean("Properties", strKey, blnDefault)
        Catch ex As System.Exception
            Exception("[GetPropertiesDataBoolean] " & strKey & ": " & ex.Message, False)
            Return blnDefault
        End Try
    End Function

    ''' <summary>
    ''' Writes the value to the ini section "Properties" (the ini file is rewritten on each write).
    ''' Booleans and integers are written as INIFile.WriteBoolean/WriteInteger write them, anything
    ''' else as its text.
    ''' </summary>
    Public Sub SavePropertiesData(ByVal strKey As String, ByVal objValue As Object)
        Try
            If objINIFile Is Nothing Then
                Exception("[SavePropertiesData] No ini file to save " & strKey, False)
                Exit Sub
            End If
            SyncLock objSavePropertiesLock
                If TypeOf objValue Is Boolean Then
                    objINIFile.WriteBoolean("Properties", strKey, CBool(objValue))
                ElseIf TypeOf objValue Is Integer Then
                    objINIFile.WriteInteger("Properties", strKey, CInt(objValue))
                Else
                    objINIFile.WriteString("Properties", strKey, If(objValue Is Nothing, "", CStr(objValue)))
                End If
            End SyncLock
        Catch ex As System.Exception
            Exception("[SavePropertiesData] " & strKey & ": " & ex.Message, False)
        End Try
    End Sub

#End Region

End Module
