''' <summary>
''' The jobs a gateway does through the central web service, run against its local stand-in (JSON
''' files in the WINLINK_STORE folder): the upload of messages queued for the CMS (CMSUpload), the
''' usage statistics report (UsageStats) and the radio-only traffic log (SendPendingMQTTEvents).
''' The tests start behind the gateway authorization, in operating mode Normal, with the server
''' setting naming a loopback listener so that the internet checks pass.
''' </summary>
Public Class CmsServiceTests
    Implements IDisposable

    Private ReadOnly strSavedServer As String = Environment.GetEnvironmentVariable("WINLINK_SERVER")
    Private ReadOnly strSavedStore As String = Environment.GetEnvironmentVariable("WINLINK_STORE")
    Private ReadOnly objServer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly strStore As String

    Public Sub New()
        Dim strIniFile As String = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "service-" & Guid.NewGuid.ToString("N"), "RMS Relay.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(strIniFile))
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")
        objINIFile = New INIFile(strIniFile, True, False)
        LocalDatabaseTests.OpenStore()
        enmOperatingMode = OperatingMode.Normal
        strStore = strExecutionDirectory & "Store"
        Environment.SetEnvironmentVariable("WINLINK_STORE", strStore)
        objServer.Start()
        Environment.SetEnvironmentVariable("WINLINK_SERVER", "127.0.0.1:" & CType(objServer.LocalEndpoint, Net.IPEndPoint).Port.ToString)
        objWL2KInterop.SetCallsign(strBaseCallsign)
        Assert.True(objWL2KInterop.TestInternet("test", False))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objServer.Stop()
        objINIFile = Nothing
        Environment.SetEnvironmentVariable("WINLINK_SERVER", strSavedServer)
        Environment.SetEnvironmentVariable("WINLINK_STORE", strSavedStore)
    End Sub

    ''' <summary>
    ''' The records the store keeps under strName ("" when none were stored).
    ''' </summary>
    Private Function Stored(strName As String) As Newtonsoft.Json.Linq.JArray
        Dim strFile As String = Path.Combine(strStore, strName & ".json")
        If Not File.Exists(strFile) Then Return New Newtonsoft.Json.Linq.JArray
        Return Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(strFile))
    End Function

    Private Shared Function QueueForCms(strMessageId As String) As String
        Dim objMessage As New LocalMessage
        objMessage.SetMessageID(strMessageId)
        objMessage.SetSender("K1ABC")
        objMessage.AddAddress("bob@example.com")
        objMessage.SetSubject("Upload " & strMessageId)
        objMessage.SetBody("Hello through the gateway")
        Assert.Equal("", objMessage.SaveNewMessage(False, False, False))
        Dim objStored As New LocalMessage
        Assert.True(objStored.GetMessage(strMessageId))
        Return objStored.Mime
    End Function

    <Fact>
    Public Sub UploadStoresTheMessageAtTheCmsAndMarksItSent()
        Dim strMime As String = QueueForCms("UPLOAD000001")
        Assert.False(objWL2KInterop.MessageOnCMS("UPLOAD000001"))

        Call New CMSUpload().UploadMessagesToCMS()

        Assert.True(objWL2KInterop.MessageOnCMS("UPLOAD000001"))
        Dim objRecord As Newtonsoft.Json.Linq.JToken = Stored("Messages").Single
        Assert.Equal("W1AW", CStr(objRecord("Callsign")))
        Assert.Equal(strMime, CStr(objRecord("Mime")))
        Assert.False(objLocalDatabase.CheckPendingOutboundCMS())
    End Sub

    <Fact>
    Public Sub MessageAlreadyAtTheCmsIsNotSentAgain()
        Dim strMime As String = QueueForCms("UPLOAD000002")
        ' Another relay has uploaded it already.
        Assert.Equal("", objWL2KInterop.MessageSend("K9XYZ", "", "UPLOAD000002", strMime))

        Call New CMSUpload().UploadMessagesToCMS()

        Assert.Equal("K9XYZ", CStr(Stored("Messages").Single()("Callsign")))
        Assert.False(objLocalDatabase.CheckPendingOutboundCMS())
        Dim objRemoved As New LocalMessage
        Assert.False(objRemoved.GetMessage("UPLOAD000002"))
    End Sub

    <Fact>
    Public Sub RefusedUploadStaysQueued()
        QueueForCms("UPLOAD000003")
        ' The forced service failure of the ini ("Set CMS Service Fail").
        objWL2KInterop.SetCMSServiceOffline("test")

        Call New CMSUpload().UploadMessagesToCMS()

        Assert.Empty(Stored("Messages"))
        Assert.True(objLocalDatabase.CheckPendingOutboundCMS())
    End Sub

    <Fact>
    Public Sub FirstCountReportsTheUsageRecordOnce()
        ' Start-up reads the counts (none stored yet) without reporting.
        objUsageStats = New UsageStats
        objUsageStats.ReadStatistics()
        Assert.Empty(Stored("Usage"))

        ' A connection is counted; no report for 20 hours, so this one is reported at once.
        objUsageStats.CountConnectionCMS()
        Dim objRecord As Newtonsoft.Json.Linq.JToken = Stored("Usage").Single
        Assert.Equal("W1AW-10", CStr(objRecord("Callsign")))
        Assert.Equal("RMSRelayUsage", CStr(objRecord("Key")))
        Assert.Equal(objUsageStats.MakeUsageRecord(True), CStr(objRecord("Record")))
        Assert.Contains(";" & Date.UtcNow.Year.ToString & ":0|1|0|", ";" & CStr(objRecord("Record")))
        Assert.EndsWith("@PUBLIC", CStr(objRecord("Record")))
        Assert.NotEqual("", objINIFile.GetString("Properties", "Last usage report", ""))

        ' The next count waits for the next reporting interval.
        objUsageStats.CountConnectionCMS()
        Assert.Single(Stored("Usage"))
    End Sub

    <Fact>
    Public Sub VersionReportIsStored()
        Using objMainForm As New Main
            objMain = objMainForm
            Try
                Assert.True(objWL2KInterop.TestInternet("test", False))
                ' As the program reports when it closes (Main_FormClosing), waiting for the report.
                objMainForm.ReportVersionWait(True, 30)
            Finally
                objMain = Nothing
            End Try
        End Using

        Dim objRecord As Newtonsoft.Json.Linq.JToken = Stored("Versions").Single
        Assert.Equal("W1AW-10", CStr(objRecord("Callsign")))
        Assert.Equal(GetType(Main).Assembly.GetName().Version.ToString, CStr(objRecord("Version")))
        Assert.Equal(GetRmsRelayOptions(True), CStr(objRecord("Options")))
    End Sub

    <Fact>
    Public Sub RadioOnlyTrafficLogIsSentAndCleared()
        Dim objMessage As New LocalMessage
        objMessage.SetMessageID("TRAFFIC00001")
        objMessage.SetSender("K1ABC")
        objMessage.AddAddress("N0CALL")
        objMessage.SetSubject("Radio-only")
        objMessage.SetBody("Sent by radio only")
        Assert.Equal("", objMessage.SaveNewMessage(False, False, False, True))
        ' What HFConnection logs for a message it sent over a radio-only link.
        Assert.True(objLocalDatabase.LogRadioOnlyMessage("TRAFFIC00001", 7102000, WinlinkServiceClasses.EventType.Outbound))
        Assert.Single(objLocalDatabase.TrafficLogGetAll())

        Dim intSavedDelay As Integer = intStartupDelay
        Dim objSender As New SendPendingMQTTEvents
        Try
            intStartupDelay = 0
            objSender.StartSendingPendingMQTTEvents()
            Dim dttGiveUp As Date = Date.UtcNow.AddSeconds(60)
            Do Until objLocalDatabase.TrafficLogGetAll().Count = 0 OrElse Date.UtcNow > dttGiveUp
                Threading.Thread.Sleep(250)
            Loop
        Finally
            objSender.StopSendingPendingMQTTEvents()
            intStartupDelay = intSavedDelay
        End Try

        Assert.Empty(objLocalDatabase.TrafficLogGetAll())
        Dim objRecord As Newtonsoft.Json.Linq.JToken = Stored("Traffic").Single
        Assert.Equal("W1AW", CStr(objRecord("Reporter")))
        Assert.Equal("TRAFFIC00001", CStr(objRecord("Traffic")("MessageId")))
        Assert.Equal(objLocalDatabase.GetMime("TRAFFIC00001"), CStr(objRecord("Traffic")("Mime")))
    End Sub

End Class
