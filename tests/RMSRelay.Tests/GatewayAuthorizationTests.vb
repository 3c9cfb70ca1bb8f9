''' <summary>
''' The gateway authorization the start-up loops on (CheckAuthorization, Main.7): with valid site
''' properties and no registration key, a gateway start asks the central check, which refuses every
''' callsign; without the Internet it is refused too; post office mode needs no authorization. The
''' message boxes it shows are answered (closed) and their text kept.
''' </summary>
Public Class GatewayAuthorizationTests
    Implements IDisposable

    Private ReadOnly strSavedServer As String = Environment.GetEnvironmentVariable("WINLINK_SERVER")
    Private ReadOnly objServer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly objMainForm As Main

    ''' <summary>
    ''' A gateway site as Site Properties leaves it (an ini without a registration key), the main
    ''' form as the program makes it, and the server setting naming a loopback listener, so that the
    ''' internet check finds the server.
    ''' </summary>
    Public Sub New()
        Dim strIniFile As String = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "auth-" & Guid.NewGuid.ToString("N"), "RMS Relay.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(strIniFile))
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")
        objINIFile = New INIFile(strIniFile, True, False)
        LocalDatabaseTests.OpenStore()
        enmOperatingMode = OperatingMode.Normal
        strGridSquare = "FN31pr"
        strServiceCodes = "PUBLIC"
        strPassword = "secret1"
        blnInternetAvailable = False
        objServer.Start()
        Environment.SetEnvironmentVariable("WINLINK_SERVER", "127.0.0.1:" & CType(objServer.LocalEndpoint, Net.IPEndPoint).Port.ToString)
        objMainForm = New Main
        objMain = objMainForm
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objMain = Nothing
        objMainForm.Dispose()
        objServer.Stop()
        objINIFile = Nothing
        blnInternetAvailable = False
        Environment.SetEnvironmentVariable("WINLINK_SERVER", strSavedServer)
    End Sub

    ''' <summary>
    ''' Runs CheckAuthorization, closing each message box or dialog it opens; lstShown gets the
    ''' text of each message box (Mono's message box form keeps it in msgbox_text).
    ''' </summary>
    Private Function CheckAuthorization(lstShown As List(Of String)) As Integer
        Using tmrAnswer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler tmrAnswer.Tick,
                Sub()
                    For Each objForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList
                        If objForm IsNot objMainForm AndAlso objForm.Modal Then
                            Dim objText As Reflection.FieldInfo = objForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                            lstShown.Add(If(objText Is Nothing, objForm.Name, CStr(objText.GetValue(objForm))))
                            objForm.Close()
                        End If
                    Next
                End Sub
            tmrAnswer.Start()
            Return CInt(GetType(Main).GetMethod("CheckAuthorization", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(objMainForm, Nothing))
        End Using
    End Function

    <Fact>
    Public Sub GatewayStartIsRefusedByTheCentralCheck()
        Assert.True(objWL2KInterop.TestInternet("test", False))
        Dim lstShown As New List(Of String)

        ' 0: the start-up opens Site Properties and asks again; a second refusal closes the program.
        Assert.Equal(0, CheckAuthorization(lstShown))
        Assert.Equal({"The callsign W1AW has not been registered with the Winlink system."}, lstShown)
        Assert.Equal("", objINIFile.GetString("Properties", "Auth Check", ""))
    End Sub

    <Fact>
    Public Sub GatewayStartWithoutTheInternetIsRefused()
        objServer.Stop()
        Assert.False(objWL2KInterop.TestInternet("test", False))
        Dim lstShown As New List(Of String)

        Assert.Equal(-1, CheckAuthorization(lstShown))
        Assert.Equal({"An Internet connection is not available to validate your registration, and you have not entered an off-line registration key."}, lstShown)
    End Sub

    <Fact>
    Public Sub PostOfficeNeedsNoAuthorization()
        enmOperatingMode = OperatingMode.PostOffice
        Dim lstShown As New List(Of String)

        Assert.Equal(1, CheckAuthorization(lstShown))
        Assert.Empty(lstShown)
    End Sub

End Class
