''' <summary>
''' Post-office sync between two relays on loopback ports, each with its own network database.
''' The program keeps a relay's state in the Globals module, so each relay lives in an application
''' domain of its own (RelaySide), set up as start-up and the sync dialogs set it up.
''' </summary>
Public Class PostOfficeSyncTests

    Private Const strPassword As String = "shared-secret"

    ''' <summary>
    ''' One relay in its own application domain: folders, ini, network database, message store and
    ''' a listening PostOfficeSync, as Main's start-up makes them.
    ''' </summary>
    Public Class RelaySide
        Inherits MarshalByRefObject

        Public Sub Open(strRoot As String, strCallsign As String, intSyncPort As Integer, strSyncPassword As String)
            OpenRelayFolder(strRoot, "[Post Office Sync]" & vbCrLf & "Password=" & strSyncPassword & vbCrLf)
            RMS_Relay.Globals.strBaseCallsign = strCallsign
            RMS_Relay.Globals.strSiteCallsign = strCallsign & "-10"
            RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.PostOffice
            RMS_Relay.Globals.objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
            RMS_Relay.Globals.StartLogEntryThread()

            Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(True))
            RMS_Relay.Globals.LoadPostOfficeSyncPassword()
            RMS_Relay.Globals.objLocalDatabase = New LocalDatabase

            RMS_Relay.Globals.strPoSyncIPAddress = Net.IPAddress.Loopback.ToString
            RMS_Relay.Globals.intPoSyncPort = intSyncPort
            RMS_Relay.Globals.blnPoSyncTrace = True
            RMS_Relay.Globals.blnPoSyncEnable = True
            RMS_Relay.Globals.objPostOfficeSync = New PostOfficeSync
            RMS_Relay.Globals.objPostOfficeSync.StartListening()
        End Sub

        ''' <summary>
        ''' A peer saved as DialogPoSyncStation saves it and listed as DialogPostOficeSync lists it.
        ''' </summary>
        Public Sub AddStation(strCallsign As String, intSyncPort As Integer, strStationPassword As String)
            Dim objStation As New RMSDatabaseLib.RMSDatabaseLib.PoSyncStation With {
                .strCallsign = RMS_Relay.Globals.PoSyncCallsign(strCallsign), .strAddress = Net.IPAddress.Loopback.ToString,
                .intPort = intSyncPort, .strPassword = strStationPassword, .blnEnable = True}
            Assert.Equal("", RMS_Relay.Globals.objSQLdatabase.PoSyncAddStation(objStation.strCallsign, objStation.blnEnable, RMS_Relay.Globals.PackPoSyncStation(objStation)))
            RMS_Relay.Globals.dicPoSyncStations.Add(objStation.strCallsign, objStation)
        End Sub

        ''' <summary>
        ''' A message kept here for pickup by strTo, saved as a client session saves it.
        ''' </summary>
        Public Sub StoreMessage(strMessageId As String, strTo As String)
            Dim objMessage As New LocalMessage
            objMessage.SetMessageID(strMessageId)
            objMessage.SetSender("N0CALL")
            objMessage.AddAddress(strTo)
            objMessage.SetSubject("Sync test " & strMessageId)
            objMessage.SetBody("Hello from " & RMS_Relay.Globals.strSiteCallsign)
            Assert.Equal("", objMessage.SaveNewMessage(False, False, False, True))
        End Sub

        ''' <summary>
        ''' What LocalConnection records when strUser takes the message.
        ''' </summary>
        Public Sub Deliver(strMessageId As String, strUser As String)
            RMS_Relay.Globals.objLocalDatabase.Delivered(strMessageId, strUser, strUser, MessageDeliveryMethod.Telnet, False, "", "")
        End Sub

        ''' <summary>
        ''' The message IDs waiting for strUser, as the LM command lists them.
        ''' </summary>
        Public Function PendingFor(strUser As String) As String()
            Return RMS_Relay.Globals.objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strUser}, True).Values.Cast(Of String).ToArray
        End Function

        Public Function Subject(strMessageId As String) As String
            Dim objMessage As LocalMessage = RMS_Relay.Globals.objLocalDatabase.GetLocalMessage(strMessageId)
            Return If(objMessage Is Nothing, "", objMessage.Subject)
        End Function

        ''' <summary>
        ''' The "Test connection" button of DialogPostOficeSync: "" when the peer took the logon.
        ''' </summary>
        Public Function TestConnection(strCallsign As String) As String
            Return RMS_Relay.Globals.objPostOfficeSync.TestConnection(RMS_Relay.Globals.dicPoSyncStations(RMS_Relay.Globals.PoSyncCallsign(strCallsign)))
        End Function

        ''' <summary>
        ''' The tries and the last success the dialog's station list shows.
        ''' </summary>
        Public Function Tries(strCallsign As String, ByRef blnSucceeded As Boolean) As Long
            Dim objStats As RMSDatabaseLib.RMSDatabaseLib.PoSyncStats = RMS_Relay.Globals.objSQLdatabase.PoSyncGetStats(RMS_Relay.Globals.PoSyncCallsign(strCallsign))
            blnSucceeded = objStats.dttLastSuccess > Date.MinValue
            Return objStats.intNumTries
        End Function

        Public Sub Close()
            RMS_Relay.Globals.blnMainClosing = True
            If RMS_Relay.Globals.objPostOfficeSync IsNot Nothing Then RMS_Relay.Globals.objPostOfficeSync.Close()
            RMS_Relay.Globals.CloseSQLdatabase()
            RMS_Relay.Globals.StopLogEntryThread()
        End Sub
    End Class

    ''' <summary>
    ''' Two relays that list each other: W1AW and K1ABC, each in its own domain and folder.
    ''' </summary>
    Private Shared Sub RunTwoRelays(strStationPasswordAtA As String, objTest As Action(Of RelaySide, RelaySide))
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "posync-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Dim objSetup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(RelaySide).Assembly.Location),
                                                 .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        Dim lstDomains As New List(Of AppDomain)
        Dim lstSides As New List(Of RelaySide)
        Try
            For Each strName As String In {"A", "B"}
                Dim objDomain As AppDomain = AppDomain.CreateDomain("relay" & strName, Nothing, objSetup)
                lstDomains.Add(objDomain)
                lstSides.Add(CType(objDomain.CreateInstanceAndUnwrap(GetType(RelaySide).Assembly.FullName, GetType(RelaySide).FullName), RelaySide))
            Next
            Dim intPortA As Integer = FreeLoopbackPort()
            Dim intPortB As Integer = FreeLoopbackPort()
            lstSides(0).Open(strRoot & "A" & Path.DirectorySeparatorChar, "W1AW", intPortA, strPassword)
            lstSides(1).Open(strRoot & "B" & Path.DirectorySeparatorChar, "K1ABC", intPortB, strPassword)
            lstSides(0).AddStation("K1ABC-10", intPortB, strStationPasswordAtA)
            lstSides(1).AddStation("W1AW-10", intPortA, strPassword)
            objTest(lstSides(0), lstSides(1))
        Finally
            For Each objSide As RelaySide In lstSides
                Try
                    objSide.Close()
                Catch
                End Try
            Next
            For Each objDomain As AppDomain In lstDomains
                Try
                    AppDomain.Unload(objDomain)
                Catch
                End Try
            Next
            Try
                Directory.Delete(strRoot, True)
            Catch
            End Try
        End Try
    End Sub

    Private Shared Function WaitUntil(objCondition As Func(Of Boolean)) As Boolean
        Dim dttGiveUp As Date = Date.UtcNow.AddSeconds(90)
        Do Until objCondition()
            If Date.UtcNow > dttGiveUp Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub StoredMessageAndItsDeliveryReachThePeer()
        RunTwoRelays(strPassword,
            Sub(objA, objB)
                ' A client leaves a message for K9XYZ on relay A: the add_message goes to B.
                objA.StoreMessage("POSYNC000001", "K9XYZ")
                Assert.True(WaitUntil(Function() objB.PendingFor("K9XYZ").Contains("POSYNC000001")), "The message did not reach relay B")
                Assert.Equal("Sync test POSYNC000001", objB.Subject("POSYNC000001"))

                ' K9XYZ takes it from B: the delivery goes back to A, where it is no longer waiting.
                objB.Deliver("POSYNC000001", "K9XYZ")
                Assert.Empty(objB.PendingFor("K9XYZ"))
                Assert.True(WaitUntil(Function() objA.PendingFor("K9XYZ").Length = 0), "The delivery did not reach relay A")
            End Sub)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedAtLogon()
        RunTwoRelays("not-the-password",
            Sub(objA, objB)
                Assert.Contains("ERROR Incorrect password received", objA.TestConnection("K1ABC-10"))
                Dim blnSucceeded As Boolean
                Assert.Equal(1L, objA.Tries("K1ABC-10", blnSucceeded))
                Assert.False(blnSucceeded)
            End Sub)
    End Sub

    ''' <summary>
    ''' The "Test connection" button, against a peer that closes as soon as it reads BYE.
    ''' </summary>
    <Fact>
    Public Sub TestConnectionSucceedsWhenThePeerClosesOnBye()
        RunTwoRelays(strPassword,
            Sub(objA, objB)
                Dim objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                objListener.Start()
                Dim tskPeer As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                    Sub()
                        Using objPeer As Net.Sockets.TcpClient = objListener.AcceptTcpClient()
                            objPeer.ReceiveTimeout = 30000
                            Dim objStream As Net.Sockets.NetworkStream = objPeer.GetStream()
                            SendLine(objStream, "POSYNCHELLO N0PEER")
                            Assert.StartsWith("POSYNCLOGON ", ReadLine(objStream))
                            SendLine(objStream, "OK")
                            Assert.Equal("BYE", ReadLine(objStream))
                        End Using
                    End Sub)
                objA.AddStation("N0PEER", CType(objListener.LocalEndpoint, Net.IPEndPoint).Port, "")
                Dim strResult As String = objA.TestConnection("N0PEER")
                tskPeer.Wait()
                objListener.Stop()
                Assert.Equal("", strResult)
            End Sub)
    End Sub

End Class
