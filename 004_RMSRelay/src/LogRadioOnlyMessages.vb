' Uploads locally stored radio-only traffic entries through objWL2KInterop on a background thread,
' and can also publish stored relay events over MQTT. StartLogging starts RadioOnlyLoggingThread
' at below-normal priority, and StopLogging ends it through KillThread. Each pass clears the
' shared blnNeedRadioOnlyMessageLogging flag before reading the traffic log. If other code sets
' the flag later, the next pass starts early instead of waiting the full five minutes.
Option Compare Text

Imports System.Threading
Imports RMSDatabaseLib
Imports WinlinkServiceClasses

Public Class LogRadioOnlyMessages
    Private thrRadioOnlyLoggingThread As Thread = Nothing

    Public Sub StartLogging()
        thrRadioOnlyLoggingThread = New Thread(AddressOf RadioOnlyLoggingThread)
        thrRadioOnlyLoggingThread.Priority = ThreadPriority.BelowNormal
        thrRadioOnlyLoggingThread.Start()
    End Sub

    Public Sub StopLogging()
        KillThread(thrRadioOnlyLoggingThread)
    End Sub

    Public Sub RadioOnlyLoggingThread()
        Dim datDelayStart As DateTime

        ' The first pass waits intStartupDelay plus 5 seconds; for example, a delay of 10 gives a
        ' 15 second sleep.
        Thread.Sleep((intStartupDelay + 5) * 1000) 'Pace ourselves going after the Internet
        datDelayStart = DateTime.UtcNow

        Do
            datDelayStart = DateTime.UtcNow

            If objWL2KInterop.HaveInternetConnection("Relay:RadioOnlyLoggingThread", False) Then
                Dim colTrafficLog As List(Of TrafficAdd)
                Dim colEventLog As List(Of RelayEvent)

                ' The flag is cleared before the log is read, so an entry added during this pass
                ' still sets the flag and triggers another pass.
                blnNeedRadioOnlyMessageLogging = False
                colTrafficLog = objLocalDatabase.TrafficLogGetAll

                For Each objTrafficAdd As TrafficAdd In colTrafficLog
                    LogRadioOnlyMessage(objTrafficAdd)
                Next
                colTrafficLog = Nothing

                ' The first failed or throwing publish sets blnLogViaMQTT to False, which skips
                ' MQTT for the remaining events and for later passes.
                If blnLogViaMQTT Then
                    colEventLog = objLocalDatabase.RelayEventGetAll

                    If colEventLog.Count > 0 Then
                        Dim objMQTT As New WinlinkMQTT.MQTT("iot.example", 1883, "YOUR_MQTT_USER", "YOUR_MQTT_PASSWORD")

                        For Each objEvent As RelayEvent In colEventLog
                            Try
                                Dim strResult As String = objMQTT.Publish("winlink/programs/" & objEvent.ReportType, objEvent.Json)
                                If strResult <> "" Then
                                    blnLogViaMQTT = False
                                    Exception("Error posting MQTT report: " & strResult, False)
                                    Exit For
                                End If
                            Catch ex As Exception
                                blnLogViaMQTT = False
                                Exception("Exception posting MQTT report: " & ex.Message, False)
                                Exit For
                            End Try
                        Next
                        objMQTT = Nothing
                    End If
                    colEventLog = Nothing
                End If

                ' The five-minute wait counts from the end of the upload, not from its start.
                datDelayStart = DateTime.UtcNow
            Else
                ' datDelayStart still holds the time from the top of the pass, so after this
                ' minute the wait loop below runs for about four more minutes at most.
                Thread.Sleep(60 * 1000)
            End If

            ' The flag is polled every 2 seconds, so a request for logging is picked up within
            ' about 2 seconds.
            Do Until blnNeedRadioOnlyMessageLogging Or (DateTime.UtcNow - datDelayStart).TotalMinutes >= 5
                Thread.Sleep(2000)
            Loop
        Loop
    End Sub

    Private Sub LogRadioOnlyMessage(ByVal objTrafficAdd As TrafficAdd)
        ' An entry is removed only when it is too large to send or when TrafficAdd returns an
        ' empty string; any other result keeps it for the next pass.
        If objTrafficAdd.Mime.Length >= 120000 Then
            'Larger than the max telnet message size allowed by WL2K
            objLocalDatabase.DeleteTrafficEntry(objTrafficAdd.MessageId)
        ElseIf objWL2KInterop.TrafficAdd(objTrafficAdd) = "" Then
            objLocalDatabase.DeleteTrafficEntry(objTrafficAdd.MessageId)
        End If
        objTrafficAdd = Nothing
    End Sub
End Class
