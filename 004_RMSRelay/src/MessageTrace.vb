Option Compare Text
Imports System.IO
Imports System.Threading
Imports System.Web

Public Class MessageTrace

    ''' <summary>
    ''' Queue.Synchronized locks each call on its own, but the Count test and Dequeue in
    ''' MessageTraceThread remain two separate calls.
    ''' </summary>
    Private queMessageTrace As Queue = Queue.Synchronized(New Queue)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Events waiting beyond this count (no Internet) go straight to PendingEvents.dat.
    ''' </summary>
    Private Const intMaxQueuedTraces As Integer = 500

    ''' <summary>
    ''' Records one event as an XML record on a single line, the line format of PendingEvents.dat.
    ''' </summary>
    Public Sub TraceEvent(ByVal strMID As String, ByVal strEvent As String, ByVal strDescription As String, Optional ByVal strRMSOriginator As String = "", Optional ByVal strMPS As String = "", Optional ByVal strFailingRMS As String = "", Optional ByVal strSubject As String = "", Optional ByVal strSender As String = "", Optional ByVal intUncompressedSize As Integer = 0, Optional ByVal intCompressedSize As Integer = 0)
        Try
            Dim objXml As New XMLlib.XMLclass
            objXml.BeginRecord(0)
            objXml.BeginBlock("messagetrace")
            objXml.AddElement("timestamp", FormatNetTime())
            objXml.AddElement("site", strSiteCallsign)
            objXml.AddElement("version", strProductVersion)
            objXml.AddElement("mid", strMID)
            objXml.AddElement("event", strEvent)
            objXml.AddElement("description", strDescription)
            objXml.AddElement("originator", strRMSOriginator)
            objXml.AddElement("mps", strMPS)
            objXml.AddElement("failingrms", strFailingRMS)
            objXml.AddElement("subject", strSubject)
            objXml.AddElement("sender", strSender)
            objXml.AddElement("uncompressedsize", intUncompressedSize.ToString)
            objXml.AddElement("compressedsize", intCompressedSize.ToString)
            objXml.EndBlock()
            QueueMessageTrace(objXml.EndRecord().Replace(vbCr, "").Replace(vbLf, ""))
        Catch ex As Exception
            Exception("[MessageTrace.TraceEvent] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the event for MessageTraceThread, starting it when needed. While the program closes,
    ''' or when the queue is full, the event is appended to PendingEvents.dat for UploadEvents.
    ''' </summary>
    Public Sub QueueMessageTrace(ByVal strXml As String)
        Dim blnToFile As Boolean = False
        SyncLock objMessageTraceLock
            If blnProgramClosing OrElse queMessageTrace.Count >= intMaxQueuedTraces Then
                blnToFile = True
            Else
                queMessageTrace.Enqueue(strXml)
                If thrMessageTrace Is Nothing Then
                    thrMessageTrace = New Thread(AddressOf MessageTraceThread)
                    thrMessageTrace.IsBackground = True
                    thrMessageTrace.Start()
                End If
            End If
        End SyncLock
        If blnToFile Then
            Try
                SyncLock objMessageTraceFileLock
                    AppendFileText(strDataDirectory & "PendingEvents.dat", strXml & vbCrLf)
                End SyncLock
            Catch ex As Exception
                Exception("[MessageTrace.QueueMessageTrace] " & ex.Message, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs until blnProgramClosing is set. While events are queued, logging exists and the
    ''' internet is up, each event is sent to syslog or, if the stricter check fails, appended to
    ''' PendingEvents.dat. thrMessageTrace is cleared on exit.
    ''' </summary>
    Private Sub MessageTraceThread()
        While Not blnProgramClosing

            While queMessageTrace.Count > 0 AndAlso (Not objLogging Is Nothing AndAlso _
            Not objWL2KInterop Is Nothing AndAlso _
            objWL2KInterop.HaveInternetConnection("Relay:MessageTraceThread", False) AndAlso _
            Not blnProgramClosing)

                Dim strXml As String = queMessageTrace.Dequeue

                ' A Nothing entry ends this drain pass early, and the outer loop resumes after its
                ' sleep.
                If IsNothing(strXml) Then Exit While

                ' Shares a lock with EventUploadThread, so an append never interleaves with the
                ' upload's read and delete of the same file.
                SyncLock objMessageTraceFileLock
                    If Not objWL2KInterop Is Nothing Then
                        ' A second, stricter connectivity test. If it fails, the event is stored
                        ' in the file instead of being lost.
                        If objWL2KInterop.TestInternet("Relay:MessageTraceThread1", False) And InternetAvailable(6) Then
                            Try
                                ' URL-encoding turns the XML's line breaks into escapes, so each
                                ' event goes out as one syslog message on facility local6.
                                Dim strDummy As String = objLogging.Write(HttpUtility.UrlEncode(strXml), SyslogLib.SyslogSeverity.SeverityInformational, SyslogLib.SyslogFacility.FacilityLocal6)
                            Catch ex As Exception
                                Exception("Message trace thread exception: " & Err.Description, False)
                            End Try

                        Else
                            ' looks like we are not able to log via syslog
                            ' save the message to be sent later if internet comes up
                            Try
                                ' One event per line, matching the File.ReadAllLines replay in
                                ' EventUploadThread.
                                AppendFileText(strDataDirectory & "PendingEvents.dat", strXml & vbCrLf)
                            Catch ex As Exception
                                ' nothing to do
                            End Try
                        End If
                    End If
                End SyncLock
            End While

            ' give it a few miliseconds before trying to send more events
            Thread.Sleep(500)

        End While

        ' Cleared so other code can see the thread has ended.
        thrMessageTrace = Nothing

    End Sub

    ''' <summary>
    ''' Starts an upload only when the interop object exists, the fast internet check passes and the
    ''' pending file exists. It also requires that no upload thread is already alive.
    ''' </summary>
    Public Sub UploadEvents()
        If Not objWL2KInterop Is Nothing Then
            If FastInternetCheck(True) Then
                If File.Exists(strDataDirectory & "PendingEvents.dat") Then
                    If thrEventUpload Is Nothing Then
                        thrEventUpload = New Thread(AddressOf EventUploadThread)
                        thrEventUpload.IsBackground = True
                        thrEventUpload.Start()
                    ElseIf thrEventUpload.IsAlive = False Then
                        thrEventUpload = New Thread(AddressOf EventUploadThread)
                        thrEventUpload.IsBackground = True
                        thrEventUpload.Start()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replays every line of the pending file to syslog. The file is deleted only if every write
    ''' returned "" without throwing; a single failure keeps the whole file, so lines already sent
    ''' go out again next time. Errors such as a missing file are swallowed.
    ''' </summary>
    Public Sub EventUploadThread()
        SyncLock objMessageTraceFileLock
            Try
                If objLogging Is Nothing Then objLogging = New SyslogLib.Syslog
                Dim astrContents() As String = File.ReadAllLines(strDataDirectory & "PendingEvents.dat")
                Dim blnAllSucceeded As Boolean = True
                For Each strLine As String In astrContents
                    Try
                        If objLogging.Write(HttpUtility.UrlEncode(strLine), SyslogLib.SyslogSeverity.SeverityInformational, SyslogLib.SyslogFacility.FacilityLocal6) <> "" Then
                            blnAllSucceeded = False
                        End If
                    Catch
                        Exception("Exception writing message trace to system log: " & Err.Description, False)
                        blnAllSucceeded = False
                    End Try
                Next
                If blnAllSucceeded = True Then File.Delete(strDataDirectory & "PendingEvents.dat")
            Catch ex As Exception
            End Try
        End SyncLock
        ' Cleared so UploadEvents can start a new upload thread later.
        thrEventUpload = Nothing

    End Sub

End Class
