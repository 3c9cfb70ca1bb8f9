Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Web
Imports SyslogLib

Public Class MessageTrace
    Private ReadOnly queMessageTrace As Queue = Queue.Synchronized(New Queue)

    Public Sub AddMessageTrace(ByVal strMID As String, ByVal strEvent As String, ByVal strDescription As String, Optional ByVal strRMSOriginator As String = "", Optional ByVal strMPS As String = "", Optional ByVal strFailingRMS As String = "", Optional ByVal strSubject As String = "", Optional ByVal strSender As String = "", Optional ByVal intUncompressedSize As Integer = 0, Optional ByVal intCompressedSize As Integer = 0)
    End Sub

    Public Sub QueueMessageTrace(ByVal strXml As String)
    End Sub

    Private Sub MessageTraceThread()
        Do While Not blnProgramClosing
            ' Draining stops when the queue is empty, logging or interop is missing, Internet is
            ' down or the program is closing; queued items wait for the next round after the 500
            ' ms sleep.
            Do While queMessageTrace.Count > 0 AndAlso (objLogging IsNot Nothing AndAlso objWL2KInterop IsNot Nothing AndAlso objWL2KInterop.HaveInternetConnection("Relay:MessageTraceThread", False) AndAlso Not blnProgramClosing)
                Dim strXml As String = CStr(queMessageTrace.Dequeue())
                ' A Nothing item ends draining for this round.
                If IsNothing(strXml) Then Exit Do

                SyncLock objMessageTraceFileLock
                    If objWL2KInterop IsNot Nothing Then
                        ' Both checks run because the operator is And, not AndAlso.
                        If objWL2KInterop.TestInternet("Relay:MessageTraceThread1", False) And InternetAvailable(6) Then
                            Try
                                ' The returned string is ignored. A throw is reported, and that
                                ' record is neither sent nor written to the file.
                                If objLogging.Write(HttpUtility.UrlEncode(strXml), SyslogSeverity.Informational, SyslogFacility.Local6) <> "" Then
                                End If
                            Catch
                                Exception("Message trace thread exception: " & Err.Description, False)
                            End Try
                        Else
                            Try
                                ' A failed append is ignored.
                                AppendFileText(strDataDirectory & "PendingEvents.dat", strXml & vbCrLf)
                            Catch
                            End Try
                        End If
                    End If
                End SyncLock
            Loop

            Thread.Sleep(500)
        Loop

        ' The shared field is cleared only once the program is closing.
        thrMessageTrace = Nothing
    End Sub

    Public Sub UploadEvents()
        If objWL2KInterop Is Nothing Then Exit Sub
        ' No upload thread is started when the quick Internet check fails.
        If FastInternetCheck(True) = False Then Exit Sub 'No Internet access

        If File.Exists(strDataDirectory & "PendingEvents.dat") Then
            thrEventUpload = New Thread(AddressOf EventUploadThread)
            thrEventUpload.Start()
        End If
    End Sub

    Public Sub EventUploadThread()
        SyncLock objMessageTraceFileLock
            Try
                Dim strLines() As String

                If objLogging Is Nothing Then
                    objLogging = New Syslog()
                End If

                strLines = File.ReadAllLines(strDataDirectory & "PendingEvents.dat")
                ' The file is deleted before sending. A line that fails to write is reported and
                ' appended to the file again for a later upload.
                File.Delete(strDataDirectory & "PendingEvents.dat")

                For Each strLine As String In strLines
                    Try
                        ' Only an exception counts as a failure here; a non-empty result from
                        ' Write does not put the line back into the file.
                        If objLogging.Write(HttpUtility.UrlEncode(strLine), SyslogSeverity.Informational, SyslogFacility.Local6) <> "" Then
                        End If
                    Catch
                        Exception("Exception writing message trace to system log: " & Err.Description, False)
                        Try
                            AppendFileText(strDataDirectory & "PendingEvents.dat", strLine & vbCrLf)
                        Catch
                        End Try
                    End Try
                Next

            Catch ex As Exception
                'Do nothing
            End Try
        End SyncLock

        ' The shared field is cleared after the lock is released, even when reading the file
        ' failed.
        thrEventUpload = Nothing
    End Sub


End Class
