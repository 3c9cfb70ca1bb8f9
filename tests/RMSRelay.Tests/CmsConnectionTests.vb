''' <summary>
''' The jobs that reach the CMS by telnet, run as a gateway runs them (operating mode Normal; the
''' tests start behind the gateway authorization, which refuses every start): the relay's own CMS
''' session (TelnetCmsSession, TelnetCmsInterface, HFConnection) and a user session it passes on
''' (TCPConnection, TCPOutbound). The "CMS" is a second relay in its own application domain, serving
''' its incoming port (TCPInbound, LocalConnection) as a post office. The program reaches the CMS
''' over TLS (ConnectToServer with SSL, to the WINLINK_SERVER setting), so a TLS front with a test
''' certificate stands before that port and keeps what passes each way.
''' </summary>
Public Class CmsConnectionTests
    Implements IDisposable

    Private Shared ReadOnly objLatin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly strSavedServer As String = Environment.GetEnvironmentVariable("WINLINK_SERVER")
    Private ReadOnly strSavedStore As String = Environment.GetEnvironmentVariable("WINLINK_STORE")
    Private ReadOnly objDomain As AppDomain
    Private ReadOnly objCms As LoopbackCms
    Private ReadOnly objFront As TlsFront
    Private objInbound As TCPInbound

#Region "Loopback CMS and TLS front"

    ''' <summary>
    ''' The second relay: folders, ini, network database and message store as start-up makes them,
    ''' in post office mode, listening on its incoming port.
    ''' </summary>
    Public Class LoopbackCms
        Inherits MarshalByRefObject

        Private objCmsInbound As TCPInbound

        Public Sub Open(strRoot As String, strCallsign As String, intPort As Integer)
            OpenRelayFolder(strRoot, "")
            RMS_Relay.Globals.strBaseCallsign = strCallsign
            RMS_Relay.Globals.strSiteCallsign = strCallsign & "-10"
            RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.PostOffice
            RMS_Relay.Globals.enmHFForwardMode = RMS_Relay.Globals.HFForwardMode.None
            RMS_Relay.Globals.blnPostOfficePasswords = False
            RMS_Relay.Globals.strCurrentChallenge = RMS_Relay.Globals.GetRandomChallengePhrase()
            RMS_Relay.Globals.objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
            RMS_Relay.Globals.StartLogEntryThread()
            Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(True))
            RMS_Relay.Globals.objLocalDatabase = New LocalDatabase

            RMS_Relay.Globals.strIncomingConnectionIP = Net.IPAddress.Loopback.ToString
            RMS_Relay.Globals.intIncomingConnectionPort = intPort
            objCmsInbound = New TCPInbound()
        End Sub

        ''' <summary>
        ''' A message held here for strTo to pick up, as a client session saves it.
        ''' </summary>
        Public Sub StoreMessage(strMessageId As String, strTo As String)
            Dim objMessage As New LocalMessage
            objMessage.SetMessageID(strMessageId)
            objMessage.SetSender("N0CALL")
            objMessage.AddAddress(strTo)
            objMessage.SetSubject("From the CMS " & strMessageId)
            objMessage.SetBody("Hello from " & RMS_Relay.Globals.strSiteCallsign)
            Assert.Equal("", objMessage.SaveNewMessage(False, False, False, True))
        End Sub

        Public Function PendingFor(strUser As String) As String()
            Return RMS_Relay.Globals.objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strUser}, True).Values.Cast(Of String).ToArray
        End Function

        Public Sub Close()
            If objCmsInbound IsNot Nothing Then objCmsInbound.Close("test end")
            RMS_Relay.Globals.CloseSQLdatabase()
            RMS_Relay.Globals.StopLogEntryThread()
        End Sub
    End Class

    ''' <summary>
    ''' Takes TLS connections on a loopback port and passes the bytes on to a plain port, keeping the
    ''' text that goes to the CMS and the text that comes back. A connection that does not start
    ''' TLS (the internet checks open one and close it) is closed.
    ''' </summary>
    Private Class TlsFront
        Implements IDisposable

        Private ReadOnly objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Private ReadOnly objCertificate As Security.Cryptography.X509Certificates.X509Certificate2
        Private ReadOnly intBackendPort As Integer
        Private ReadOnly sbdToCms As New StringBuilder
        Private ReadOnly sbdFromCms As New StringBuilder
        Private ReadOnly lstOpen As New List(Of Net.Sockets.TcpClient)
        Private intSessions As Integer
        Public ReadOnly intPort As Integer

        Public Sub New(intCmsPort As Integer)
            intBackendPort = intCmsPort
            objCertificate = New Security.Cryptography.X509Certificates.X509Certificate2(Path.Combine(Path.GetDirectoryName(GetType(TlsFront).Assembly.Location), "loopback-cms.pfx"), "")
            objListener.Start()
            intPort = CType(objListener.LocalEndpoint, Net.IPEndPoint).Port
            objListener.BeginAcceptTcpClient(AddressOf OnAccept, Nothing)
        End Sub

        Public ReadOnly Property Sessions As Integer
            Get
                Return Threading.Interlocked.CompareExchange(intSessions, 0, 0)
            End Get
        End Property

        Public Function ToCms() As String
            SyncLock sbdToCms
                Return sbdToCms.ToString
            End SyncLock
        End Function

        Public Function FromCms() As String
            SyncLock sbdFromCms
                Return sbdFromCms.ToString
            End SyncLock
        End Function

        Private Sub OnAccept(objResult As IAsyncResult)
            Dim objClient As Net.Sockets.TcpClient
            Try
                objClient = objListener.EndAcceptTcpClient(objResult)
                objListener.BeginAcceptTcpClient(AddressOf OnAccept, Nothing)
            Catch
                Return
            End Try
            Dim objTls As New Net.Security.SslStream(objClient.GetStream())
            Try
                objClient.ReceiveTimeout = 10000
                objTls.AuthenticateAsServer(objCertificate)
                objClient.ReceiveTimeout = 0
            Catch
                objClient.Close()
                Return
            End Try
            Threading.Interlocked.Increment(intSessions)
            Dim objBackend As New Net.Sockets.TcpClient("127.0.0.1", intBackendPort)
            SyncLock lstOpen
                lstOpen.Add(objClient)
                lstOpen.Add(objBackend)
            End SyncLock
            Dim thrBack As New Threading.Thread(Sub() Pump(objBackend.GetStream(), objTls, sbdFromCms, objClient)) With {.IsBackground = True}
            thrBack.Start()
            Pump(objTls, objBackend.GetStream(), sbdToCms, objBackend)
        End Sub

        ''' <summary>
        ''' Copies until the source ends, then closes the other side so the end passes through.
        ''' </summary>
        Private Sub Pump(objFrom As Stream, objTo As Stream, sbdText As StringBuilder, objOther As Net.Sockets.TcpClient)
            Dim bytBuffer(4095) As Byte
            Try
                Do
                    Dim intCount As Integer = objFrom.Read(bytBuffer, 0, bytBuffer.Length)
                    If intCount <= 0 Then Exit Do
                    SyncLock sbdText
                        sbdText.Append(objLatin1.GetString(bytBuffer, 0, intCount))
                    End SyncLock
                    objTo.Write(bytBuffer, 0, intCount)
                Loop
            Catch
            End Try
            objOther.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            objListener.Stop()
            SyncLock lstOpen
                lstOpen.ForEach(Sub(c) c.Close())
            End SyncLock
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' This relay as a gateway W1AW-10 (store, folders, ini), the CMS K1CMS-10 in its own domain, the
    ''' TLS front before it, and the server setting naming the front.
    ''' </summary>
    Public Sub New()
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "cms-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strRoot)
        Dim strIniFile As String = strRoot & "RMS Relay.ini"
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")
        objINIFile = New INIFile(strIniFile, True, False)
        LocalDatabaseTests.OpenStore()
        enmOperatingMode = OperatingMode.Normal
        enmHFForwardMode = HFForwardMode.None
        Environment.SetEnvironmentVariable("WINLINK_STORE", strExecutionDirectory & "Store")

        Dim objSetup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(LoopbackCms).Assembly.Location),
                                                 .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        objDomain = AppDomain.CreateDomain("loopback-cms", Nothing, objSetup)
        objCms = CType(objDomain.CreateInstanceAndUnwrap(GetType(LoopbackCms).Assembly.FullName, GetType(LoopbackCms).FullName), LoopbackCms)
        Dim intCmsPort As Integer = FreeLoopbackPort()
        objCms.Open(strRoot & "CMS" & Path.DirectorySeparatorChar, "K1CMS", intCmsPort)
        objFront = New TlsFront(intCmsPort)
        Environment.SetEnvironmentVariable("WINLINK_SERVER", "127.0.0.1:" & objFront.intPort.ToString)
        Assert.True(objWL2KInterop.TestInternet("test", False))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If objInbound IsNot Nothing Then objInbound.Close("test end")
        objFront.Dispose()
        Try
            objCms.Close()
        Catch
        End Try
        Try
            AppDomain.Unload(objDomain)
        Catch
        End Try
        objINIFile = Nothing
        Environment.SetEnvironmentVariable("WINLINK_SERVER", strSavedServer)
        Environment.SetEnvironmentVariable("WINLINK_STORE", strSavedStore)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Runs the window messages (the session window's poll timer) until the condition holds.
    ''' </summary>
    Private Shared Function PumpUntil(objCondition As Func(Of Boolean), intSeconds As Integer) As Boolean
        Dim dttGiveUp As Date = Date.UtcNow.AddSeconds(intSeconds)
        Do Until objCondition()
            If Date.UtcNow > dttGiveUp Then Return False
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Shared Function PendingFor(strUser As String) As List(Of String)
        Return objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strUser}, True).Values.Cast(Of String).ToList
    End Function

#End Region

    <Fact>
    Public Sub CmsTelnetSessionIsRefusedAtTheLoginAndGivesUpAfterFiveTries()
        ' One message each way: one held at the CMS for our local user K9XYZ, one queued here for the CMS.
        objCms.StoreMessage("CMSDOWN00001", "K9XYZ")
        Assert.True(objLocalDatabase.UpdateLocalUser("K9XYZ", True))
        Dim objUp As New LocalMessage
        objUp.SetMessageID("CMSUP0000001")
        objUp.SetSender("K9XYZ")
        objUp.AddAddress("bob@example.com")
        objUp.SetSubject("To the CMS")
        objUp.SetBody("Hello")
        Assert.Equal("", objUp.SaveNewMessage(False, False, False))
        Assert.True(objLocalDatabase.CheckPendingOutboundCMS())

        ' The poll timer's check (Main.4) opens the session window through DoAutomaticTelnetCmsCheck.
        Dim dttBefore As Date = Date.UtcNow
        Using objMainForm As New Main
            GetType(Main).GetMethod("DoAutomaticTelnetCmsCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(objMainForm, Nothing)
            Assert.True(dlgTelnetCmsForwarding IsNot Nothing)
            Assert.True(PumpUntil(Function() dlgTelnetCmsForwarding Is Nothing, 150), "The CMS session window did not close: " & objFront.Sessions & " " & objFront.FromCms().Replace(vbCr, "/"))
        End Using

        ' Up to the login it works: the CMS prompts, we answer with our callsign; its password
        ' prompt is answered "CMSTelnet", which the CMS (checking the hidden ham password) refuses.
        Dim strFromCms As String = objFront.FromCms()
        Dim strToCms As String = objFront.ToCms()
        Assert.StartsWith("Callsign :" & vbCr & "Password :" & vbCr & "*** RMS Relay Password does not match - Disconnecting", strFromCms)
        Assert.StartsWith("W1AW-10" & vbCr & "CMSTelnet" & vbCr, strToCms)
        ' Each refusal fails the link; the session tries five times and then closes.
        Assert.Equal(5, objFront.Sessions)
        Assert.Equal(5, (strToCms.Length - strToCms.Replace("CMSTelnet", "").Length) \ "CMSTelnet".Length)
        Assert.DoesNotContain(";FR:", strToCms)
        Assert.True(dttTelnetFailTime >= dttBefore)
        ' Nothing moved either way.
        Assert.Equal({"CMSDOWN00001"}, objCms.PendingFor("K9XYZ"))
        Assert.True(objLocalDatabase.CheckPendingOutboundCMS())
    End Sub

    <Fact>
    Public Sub UserSessionIsPassedOnToTheCmsWithItsCallsignAndPassword()
        objCms.StoreMessage("CMSDOWN00002", "K1ABC")
        intIncomingConnectionPort = FreeLoopbackPort()
        strIncomingConnectionIP = "127.0.0.1"
        objInbound = New TCPInbound()

        Using objUser As New Net.Sockets.TcpClient("127.0.0.1", intIncomingConnectionPort)
            objUser.ReceiveTimeout = 30000
            Dim objStream As Net.Sockets.NetworkStream = objUser.GetStream()
            ' Our own prompt; the callsign opens the connection to the CMS, whose callsign prompt
            ' TCPOutbound answers itself.
            Assert.Equal("Callsign :", ReadLine(objStream))
            SendLine(objStream, "K1ABC")
            ' From here the user talks to the CMS.
            Assert.Equal("Password :", ReadLine(objStream))
            SendLine(objStream, strHamPassword)
            Dim strLine As String
            Do
                strLine = ReadLine(objStream)
                Assert.True(strLine IsNot Nothing, "Closed before the CMS prompt")
            Loop Until strLine.EndsWith("K1CMS-10 RMS Relay >")
            SendLine(objStream, "LM")
            Assert.StartsWith("CMSDOWN00002 ", ReadLine(objStream))
        End Using

        ' What went to the CMS: the callsign alone, as one block without a line end (the server
        ' takes its whole first block as the callsign), then the user's own lines, the password first.
        Assert.StartsWith("K1ABC" & strHamPassword & vbCr & "LM" & vbCr, objFront.ToCms())
        Assert.Equal(1, objFront.Sessions)
    End Sub

End Class
