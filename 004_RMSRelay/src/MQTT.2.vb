' Wraps an M2Mqtt client that subscribes to broker topics and feeds received event messages into
' the shared report queue consumed by ConnectionTracking.CheckReports. Connect must run before
' Publish or Close have any effect; it builds the client, hooks the receive and acknowledgement
' handlers, connects and subscribes. Every use of the client takes mqttLock except IsConnected, so
' Close cannot drop the client while Connect or Publish is working with it. The receive handler
' runs on the library's thread and hands data over only through the queue under objQueueLock.
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages

Public Class MQTT

    Private client As MqttClient = Nothing
    ''' <summary>
    ''' Topics from the last successful connect, kept so Close can unsubscribe the same set.
    ''' </summary>
    Private strCurrentTopic() As String
    Private strHost As String
    Private intPort As Integer
    Private strAccount As String
    Private strPassword As String
    Private mqttLock As New Object
    Public Sub New(Optional ByVal HostArg As String = "mqtt-broker.example", _
                   Optional ByVal PortArg As Integer = 1883, _
                   Optional ByVal AccountArg As String = "Client-user", _
                   Optional ByVal PasswordArg As String = "<MQTT_PASSWORD>")
        strHost = HostArg
        intPort = PortArg
        strAccount = AccountArg
        strPassword = PasswordArg
    End Sub
    Public Function Connect(ByVal strTopic() As String) As Boolean
        Try
            SyncLock mqttLock
                ' Each call builds a fresh client and connects with a new GUID as the client id.
                client = New MqttClient(strHost, intPort)
                AddHandler client.MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived
                AddHandler client.MqttMsgSubscribed, AddressOf client_MqttMsgSubscribed
                AddHandler client.MqttMsgUnsubscribed, AddressOf client_MqttMsgUnsubscribed
                AddHandler client.MqttMsgPublished, AddressOf client_MqttMsgPublished
                client.Connect(Guid.NewGuid().ToString(), strAccount, strPassword)
                strCurrentTopic = strTopic
            End SyncLock
        Catch
            ' A connect failure leaves strCurrentTopic unchanged.
            Return False
        End Try
        Try
            SyncLock mqttLock
                ' All topics are subscribed in one request with a single QoS level 0 entry; if
                ' this throws, False is returned even though the client stays connected.
                client.Subscribe(strTopic, New Byte() {0})
            End SyncLock
        Catch ex As Exception
            Dim strMessage As String = ex.Message
            Return False
        End Try
        Return True
    End Function
    Public Sub Close()
        SyncLock mqttLock
            If client IsNot Nothing Then
                If client.IsConnected Then
                    Try
                        ' Errors from unsubscribing or disconnecting are ignored, and the client
                        ' is released either way, so IsConnected reports False afterwards.
                        client.Unsubscribe(strCurrentTopic)
                        If client.IsConnected Then client.Disconnect()
                    Catch
                    End Try
                End If
                client = Nothing
            End If
        End SyncLock
    End Sub

    Public Function IsConnected() As Boolean
        Try
            ' Read without mqttLock; Publish calls it while holding the lock, which SyncLock
            ' allows on the same thread.
            If client IsNot Nothing AndAlso client.IsConnected Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns "" on success; otherwise it says that the broker is not connected, or gives the
    ''' exception text. Messages go out at QoS 1 and are not retained.
    ''' </summary>
    Public Function Publish(ByVal strTopic As String, strMessage As String) As String
        Dim Data As Byte() = System.Text.Encoding.UTF8.GetBytes(strMessage)
        Try
            SyncLock mqttLock
                ' The check and the publish share one hold of the lock, so Close cannot clear the
                ' client between them.
                If Not IsConnected() Then Return "Not connected to MQTT server"
                client.Publish(strTopic, Data, 1, False)
            End SyncLock
        Catch ex As Exception
            Return "Exception publishing: " & ex.Message
        End Try
        Return ""
    End Function
    Private Sub client_MqttMsgPublishReceived(ByVal sender As Object, ByVal e As MqttMsgPublishEventArgs)
        Try
            Dim json As String = ByteArrayToString(e.Message)
            Dim strTopic As String = e.Topic
            ' Messages on other topics are dropped; matching ones are queued as raw text and
            ' parsed later by ConnectionTracking.
            If strTopic.StartsWith("winlink/programs/event") Then
                Dim objReport As New MQTTreport
                objReport.Topic = strTopic
                objReport.Json = json
                SyncLock objQueueLock
                    Try
                        queMQTTreports.Enqueue(objReport)
                    Catch
                    End Try
                End SyncLock
            End If

        Catch
        End Try
    End Sub
    Private Sub client_MqttMsgUnsubscribed(ByVal sender As Object, ByVal e As MqttMsgUnsubscribedEventArgs)

    End Sub

    Private Sub client_MqttMsgSubscribed(ByVal sender As Object, ByVal e As MqttMsgSubscribedEventArgs)

    End Sub

    Private Sub client_MqttMsgPublished(ByVal sender As Object, ByVal e As MqttMsgPublishedEventArgs)

    End Sub
End Class
