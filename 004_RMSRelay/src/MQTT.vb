Option Compare Text
Imports System.Text
Imports uPLibrary.Networking.M2Mqtt

''' <summary>
''' Wraps one M2Mqtt client. Every use of the client goes through mqttLock, and received reports are
''' handed to the shared queMQTTreports queue under objQueueLock.
''' </summary>
Public Class MQTT

    Private client As MqttClient = Nothing
    ''' <summary>
    ''' Kept so Close can unsubscribe the same topics that Connect subscribed.
    ''' </summary>
    Private strCurrentTopic() As String
    Private strHost As String
    Private intPort As Integer
    Private strAccount As String
    Private strPassword As String
    Private mqttLock As New Object
    ''' <summary>
    ''' Received payloads over 16 × 1024 = 16384 bytes are dropped unread.
    ''' </summary>
    Private Const intMaxMqttReportBytes As Integer = 16 * 1024
    ''' <summary>
    ''' When the queue holds this many reports, new ones are discarded and the queued ones are kept.
    ''' </summary>
    Private Const intMaxQueuedMqttReports As Integer = 1000

    ' putting the defaults into the argument defaults makes it so we can call new MQTT with no arguments
    Public Sub New(Optional ByVal HostArg As String = "iot.example", Optional ByVal PortArg As Integer = 1883, Optional ByVal AccountArg As String = "Client-user", Optional ByVal PasswordArg As String = "YOUR_MQTT_PASSWORD")

        strHost = HostArg
        intPort = PortArg
        strAccount = AccountArg
        strPassword = PasswordArg

    End Sub

    ''' <summary>
    ''' Builds a new client on every call and attaches the handlers before Connect and Subscribe, so
    ''' messages arriving right after subscription reach the handler. Any exception gives False.
    ''' </summary>
    Public Function Connect(ByVal strTopic() As String) As Boolean
        Dim strClientId As String

        Try
            SyncLock (mqttLock)
                client = New MqttClient(strHost, intPort)
                ' register to message received 
                AddHandler client.MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived

                AddHandler client.MqttMsgSubscribed, AddressOf client_MqttMsgSubscribed
                AddHandler client.MqttMsgUnsubscribed, AddressOf client_MqttMsgUnsubscribed
                AddHandler client.MqttMsgPublished, AddressOf client_MqttMsgPublished


                ' A fresh GUID gives each connection a distinct client id.
                strClientId = Guid.NewGuid().ToString()
                client.Connect(strClientId, strAccount, strPassword)
                strCurrentTopic = strTopic
                ' Subscribes with QoS level 1, given in the single-element array.
                client.Subscribe(strTopic, New Byte() {1})
            End SyncLock
        Catch ex As Exception
            Dim strDummy As String = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Unsubscribes and disconnects, ignoring errors. The client is set to Nothing either way, so
    ''' IsConnected reports False afterwards.
    ''' </summary>
    Public Sub Close()
        SyncLock (mqttLock)
            If client IsNot Nothing Then
                If client.IsConnected Then
                    Try
                        client.Unsubscribe(strCurrentTopic)
                        If client.IsConnected Then client.Disconnect()
                    Catch
                    End Try
                End If
                client = Nothing
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Reports False when there is no client or when reading its state throws.
    ''' </summary>
    Public Function IsConnected() As Boolean
        SyncLock (mqttLock)
            Try
                If client IsNot Nothing Then
                    If client.IsConnected Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch
                Return False
            End Try
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Returns "" on success, or the error text otherwise; callers test for "". It sends at QoS 1
    ''' without retain. The nested IsConnected call takes mqttLock again, which works because
    ''' Monitor locks are reentrant.
    ''' </summary>
    Public Function Publish(ByVal strTopic As String, ByVal strMessage As String) As String
        Dim bytMessage As Byte()
        bytMessage = Encoding.UTF8.GetBytes(strMessage)

        Try
            SyncLock (mqttLock)
                If Not IsConnected() Then
                    Return "Not connected to MQTT server"
                End If
                client.Publish(strTopic, bytMessage, 1, False)
            End SyncLock
        Catch ex As Exception
            Return "Exception publishing: " & ex.Message
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Accepts only the two topics and payloads within the size limit, then queues the topic and
    ''' decoded JSON for other threads to read. Any exception ends handling of that message
    ''' silently.
    ''' </summary>
    Private Sub client_MqttMsgPublishReceived(ByVal sender As Object, ByVal e As uPLibrary.Networking.M2Mqtt.Messages.MqttMsgPublishEventArgs)

        Try
            If e.Topic <> "winlink/programs/event" AndAlso e.Topic <> "winlink/programs/relay" Then
                Return
            End If

            If e.Message Is Nothing OrElse e.Message.Length > intMaxMqttReportBytes Then
                Return
            End If

            Dim strJsonMsg As String = ByteArrayToString(e.Message)

            Dim report As New MQTTreport
            report.Topic = e.Topic
            report.Json = strJsonMsg

            SyncLock objQueueLock
                Try
                    If queMQTTreports.Count < intMaxQueuedMqttReports Then
                        queMQTTreports.Enqueue(report)
                    End If
                Catch

                End Try
            End SyncLock

        Catch

        End Try

    End Sub

    Private Sub client_MqttMsgUnsubscribed(ByVal sender As Object, ByVal e As uPLibrary.Networking.M2Mqtt.Messages.MqttMsgUnsubscribedEventArgs)

    End Sub

    Private Sub client_MqttMsgSubscribed(ByVal sender As Object, ByVal e As uPLibrary.Networking.M2Mqtt.Messages.MqttMsgSubscribedEventArgs)

    End Sub

    Private Sub client_MqttMsgPublished(ByVal sender As Object, ByVal e As uPLibrary.Networking.M2Mqtt.Messages.MqttMsgPublishedEventArgs)

    End Sub

End Class
