Option Compare Text
Imports System.Threading

Public Class SendPendingMQTTEvents

    Private thrSendPendingMQTTEvents As Thread = Nothing
    ''' <summary>
    ''' Integer backing for blnStopRadioLogging, read and written through the interlocked helpers.
    ''' </summary>
    Private intStopRadioLogging As Integer = 0
    ''' <summary>
    ''' Pause of 100 ms between consecutive MQTT publishes within one pass.
    ''' </summary>
    Private Const intMqttPublishPacingMilliseconds As Integer = 100

    Public Sub StartSendingPendingMQTTEvents()

        thrSendPendingMQTTEvents = New Thread(AddressOf SendPendingThread)
        thrSendPendingMQTTEvents.Priority = ThreadPriority.BelowNormal
        thrSendPendingMQTTEvents.IsBackground = True
        thrSendPendingMQTTEvents.Start()

    End Sub

    ''' <summary>
    ''' Sets the stop flag and waits up to 5 seconds for the thread to finish. It then calls Abort,
    ''' ignoring any exception from that call.
    ''' </summary>
    Public Sub StopSendingPendingMQTTEvents()

        blnStopRadioLogging = True
        If Not thrSendPendingMQTTEvents Is Nothing Then
            thrSendPendingMQTTEvents.Join(5000)

            Try
                thrSendPendingMQTTEvents.Abort()
            Catch

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Going through ReadInterlockedBoolean and WriteInterlockedBoolean lets a value set by
    ''' StopSendingPendingMQTTEvents be seen by the worker thread.
    ''' </summary>
    Private Property blnStopRadioLogging() As Boolean
        Get
            Return ReadInterlockedBoolean(intStopRadioLogging)
        End Get
        Set(value As Boolean)
            WriteInterlockedBoolean(intStopRadioLogging, value)
        End Set
    End Property

    ''' <summary>
    ''' First waits intStartupDelay plus 5 seconds, so a delay of 10 waits 15 s. Each pass uploads
    ''' stored traffic records, then publishes stored relay events if MQTT logging is on and
    ''' connected, then waits out the rest of a 5-minute cycle.
    ''' </summary>
    Public Sub SendPendingThread()
        Dim dttLastTimeSent As Date

        Thread.Sleep((intStartupDelay + 5) * 1000)

        dttLastTimeSent = Date.UtcNow

        While blnStopRadioLogging = False

            dttLastTimeSent = Date.UtcNow

            ' When offline, sleeps 60 s and jumps to the wait. dttLastTimeSent was set at the top
            ' of the pass, so the wait ends 5 minutes after the pass began, about 4 minutes after
            ' this sleep.
            If Not objWL2KInterop.HaveInternetConnection("Relay:SendPendingMQTTEvents", False) Then
                Thread.Sleep(60000)
                GoTo Done
            End If

            ' Cleared before the traffic log is read, so if it is set again later the next wait at
            ' Done ends early.
            blnNeedRadioOnlyMessageLogging = False
            Try
                ' Each record is uploaded through LogRadioOnlyMessage. An exception stops the rest
                ' of the list for this pass, and the records stay stored for the next one.
                Dim lstTrafficLog As List(Of WinlinkServiceClasses.TrafficAdd) = objLocalDatabase.TrafficLogGetAll

                For Each objTrafficAdd As WinlinkServiceClasses.TrafficAdd In lstTrafficLog
                    LogRadioOnlyMessage(objTrafficAdd)
                Next

                lstTrafficLog = Nothing

            Catch
                Exception("SendPendingMQTTEvents TrafficLogGetAll exception: " & Err.Description, False)
            End Try

            If blnLogViaMQTT Then
                If MQTTconnected() Then
                    Dim lstRelayEvents As List(Of RMSDatabaseLib.RelayEvent) = Nothing

                    Try
                        lstRelayEvents = objLocalDatabase.RelayEventGetAll
                    Catch
                        Exception("SendPendingMQTTEvents RelayEventGetAll exception: " & Err.Description, False)
                    End Try

                    If Not lstRelayEvents Is Nothing AndAlso lstRelayEvents.Count > 0 Then
                        ' After the first failed publish, the remaining events are written back
                        ' with LogRelayEvent instead of being tried, so they wait for a later
                        ' pass.
                        Dim blnPreviousFailure As Boolean = False
                        Dim blnFirstPublish As Boolean = True
                        For Each RelayEvent As RMSDatabaseLib.RelayEvent In lstRelayEvents
                            If blnPreviousFailure Then
                                Try
                                    objLocalDatabase.LogRelayEvent(RelayEvent.ReportType, RelayEvent.Json)
                                Catch ex As Exception
                                    Exception("[SendPendingMQTTEvents] re-store LogRelayEvent: " & ex.Message, False)
                                End Try
                            Else
                                If blnFirstPublish Then
                                    blnFirstPublish = False
                                Else
                                    Thread.Sleep(intMqttPublishPacingMilliseconds)
                                End If

                                Dim strMqttResult As String

                                Try
                                    ' The topic is "winlink/programs/" plus ReportType, so a
                                    ' ReportType of "relay" publishes to "winlink/programs/relay".
                                    strMqttResult = objMQTT.Publish("winlink/programs/" & RelayEvent.ReportType, RelayEvent.Json)
                                    If strMqttResult <> "" Then
                                        blnPreviousFailure = True
                                        objLocalDatabase.LogRelayEvent(RelayEvent.ReportType, RelayEvent.Json)
                                        Exception("Error posting MQTT report: " & strMqttResult, False)
                                    End If

                                Catch ex As Exception
                                    blnPreviousFailure = True
                                    objLocalDatabase.LogRelayEvent(RelayEvent.ReportType, RelayEvent.Json)

                                    Exception("Exception posting MQTT report: " & ex.Message, False)
                                End Try
                            End If
                        Next

                    End If

                End If
            End If

            ' Restarts the 5-minute cycle from the end of the work just done.
            dttLastTimeSent = Date.UtcNow

Done:
            ' Polls every 2 s. The wait ends on stop, when new radio-only logging is requested, or
            ' once 5 minutes have passed since dttLastTimeSent.
            While blnStopRadioLogging = False AndAlso blnNeedRadioOnlyMessageLogging = False AndAlso (Date.UtcNow - dttLastTimeSent).TotalMinutes < 5
                Thread.Sleep(2000)
            End While
        End While

    End Sub

    ''' <summary>
    ''' Records whose Mime is 120000 characters or longer are deleted without upload. Others are
    ''' deleted only when TrafficAdd returns "", and failed ones stay stored for the next pass.
    ''' </summary>
    Private Sub LogRadioOnlyMessage(ByVal objTrafficAdd As WinlinkServiceClasses.TrafficAdd)

        ' TrafficAdd returns an empty string on success

        If objTrafficAdd.Mime.Length >= 120000 Then
            objLocalDatabase.DeleteTrafficEntry(objTrafficAdd.MessageId)
        ElseIf objWL2KInterop.TrafficAdd(objTrafficAdd) = "" Then
            objLocalDatabase.DeleteTrafficEntry(objTrafficAdd.MessageId)
        End If

        objTrafficAdd = Nothing

    End Sub

End Class
