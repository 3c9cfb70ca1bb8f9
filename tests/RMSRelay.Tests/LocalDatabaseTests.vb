''' <summary>
''' The message store (LocalDatabase) as the program's own callers use it: LocalMessage saves a
''' message, the connection and mail sessions list, deliver and de-duplicate it, and the settings
''' dialogs keep local users and e-mail accounts.
''' </summary>
Public Class LocalDatabaseTests

    ''' <summary>
    ''' Sets the globals up as start-up does: fresh folders (ending in a separator), the network
    ''' database opened through RMSDatabaseLib, then the store on top of it.
    ''' </summary>
    Friend Shared Sub OpenStore()
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "ldb-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        strExecutionDirectory = strRoot
        strDataDirectory = strRoot & "Data" & Path.DirectorySeparatorChar
        strMessageDirectory = strRoot & "Messages" & Path.DirectorySeparatorChar
        strLogsDirectory = strRoot & "Logs" & Path.DirectorySeparatorChar
        For Each strFolder As String In {strDataDirectory, strMessageDirectory, strLogsDirectory}
            Directory.CreateDirectory(strFolder)
        Next
        strSiteCallsign = "W1AW-10"
        strBaseCallsign = "W1AW"
        enmOperatingMode = OperatingMode.Normal
        blnHoldLocalUserMail = False
        enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific
        objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
        objSQLdatabase = New RMSDatabaseLib.RMSDatabaseLib
        Assert.True(objSQLdatabase.SetParameters(strBaseCallsign, "PUBLIC", strDataDirectory))
        Assert.True(objSQLdatabase.InitializeDatabase(), objSQLdatabase.LastException())
        objLocalDatabase = New LocalDatabase
    End Sub

    Private Shared Function NewMessage(strMessageId As String, strTo As String) As LocalMessage
        Dim objMessage As New LocalMessage
        objMessage.SetMessageID(strMessageId)
        objMessage.SetSender("K1ABC")
        objMessage.AddAddress(strTo)
        objMessage.SetSubject("Store test " & strMessageId)
        objMessage.SetBody("Hello from the store test")
        Return objMessage
    End Function

    Private Shared Function PendingFor(strUser As String) As List(Of String)
        Return objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strUser}, True).Values.Cast(Of String).ToList
    End Function

    <Fact>
    Public Sub HeldMessageWaitsForItsAddresseeUntilPickedUp()
        OpenStore()
        ' Local-only: kept here for N0CALL to pick up.
        Assert.Equal("", NewMessage("LDBTEST00001", "N0CALL").SaveNewMessage(False, False, False, True))

        Assert.Equal({"LDBTEST00001"}, PendingFor("N0CALL"))
        Assert.Empty(PendingFor("K9XYZ"))
        Assert.False(objLocalDatabase.CheckPendingOutboundCMS())

        ' The MIME is where LocalMessage reads it back.
        Dim objStored As New LocalMessage
        Assert.True(objStored.GetMessage("LDBTEST00001"))
        Assert.Equal("Store test LDBTEST00001", objStored.Subject)

        ' N0CALL takes it over a connection, which records the delivery as LocalConnection does.
        objLocalDatabase.Delivered("LDBTEST00001", "N0CALL", "N0CALL", MessageDeliveryMethod.Telnet, False, "", "")
        Assert.Empty(PendingFor("N0CALL"))
    End Sub

    <Fact>
    Public Sub InternetMessageIsQueuedForTheCmsUntilUploaded()
        OpenStore()
        Assert.Equal("", NewMessage("LDBTEST00002", "bob@example.com").SaveNewMessage(False, False, False))

        Assert.True(objLocalDatabase.CheckPendingOutboundCMS())
        Dim lstQueue As List(Of PendingMessageEntry) = objLocalDatabase.GetPendingOutboundMessagesList(True, False, False, blnHoldLocalUserMail)
        Assert.Equal({"LDBTEST00002"}, lstQueue.Select(Function(e) e.strMessageId).ToArray)
        Assert.Equal("SMTP:bob@example.com", objLocalDatabase.GetDestinationList("LDBTEST00002").Single.Destination)

        ' What CMSUpload records after a successful upload.
        objLocalDatabase.DeliveredToCMS("LDBTEST00002")
        objLocalDatabase.Delivered("LDBTEST00002", "", "", MessageDeliveryMethod.CMS, False, "", "")
        Assert.False(objLocalDatabase.CheckPendingOutboundCMS())
        Assert.Empty(objLocalDatabase.GetPendingOutboundMessagesList(True, False, False, blnHoldLocalUserMail))
    End Sub

    <Fact>
    Public Sub DuplicateMessageIdIsRefused()
        OpenStore()
        Assert.Equal("", NewMessage("LDBTEST00003", "N0CALL").SaveNewMessage(False, False, False, True))

        ' A B2 proposal of a stored message ID is answered "N" (LocalConnection, HFConnection).
        Assert.True(objLocalDatabase.IsMidSeen("LDBTEST00003"))
        Assert.False(objLocalDatabase.IsMidSeen("LDBTEST00099"))

        ' Saving the same ID again does not queue a second copy.
        Assert.Equal("", NewMessage("LDBTEST00003", "N0CALL").SaveNewMessage(False, False, False, True))
        Assert.Equal({"LDBTEST00003"}, PendingFor("N0CALL"))

        ' A claimed ID (LocalMessage's ping answer) is refused until the claim is released.
        Dim blnSeen As Boolean
        Assert.True(objLocalDatabase.TryClaimMidSeen("LDBTEST00004", blnSeen))
        Assert.False(blnSeen)
        Assert.True(objLocalDatabase.TryClaimMidSeen("LDBTEST00004", blnSeen))
        Assert.True(blnSeen)
        objLocalDatabase.ReleaseMidSeenClaim("LDBTEST00004")
        Assert.True(objLocalDatabase.TryClaimMidSeen("LDBTEST00004", blnSeen))
        Assert.False(blnSeen)
    End Sub

    <Fact>
    Public Sub LocalUserAndEmailAccountAreStoredAndChecked()
        OpenStore()
        ' DialogLocalUsers
        Assert.NotEqual("", objLocalDatabase.LocalUserValidate("NOT A CALL!"))
        Assert.Equal("", objLocalDatabase.AddLocalUser("N0CALL"))
        Assert.True(objLocalDatabase.LocalUserContains("N0CALL"))
        Assert.Contains("N0CALL", objLocalDatabase.LocalUsersList())
        ' A connecting user is added only when the caller asks for it.
        Assert.False(objLocalDatabase.UpdateLocalUser("K1NEW", False))
        Assert.True(objLocalDatabase.UpdateLocalUser("K1NEW", True))
        Assert.True(objLocalDatabase.LocalUserContains("K1NEW"))

        ' DialogSmtpPopSettings, then the SMTP/POP3 logins.
        objLocalDatabase.EmailAuthorizedAdd(New EmailAuthorizedEntry With {.Callsign = "N0CALL", .Password = "secret"})
        Assert.True(objLocalDatabase.IsEmailAuthorizedCallsign("N0CALL"))
        Assert.Equal({"N0CALL"}, objLocalDatabase.EmailAuthorizedGetList().Select(Function(e) e.Callsign).ToArray)
        Assert.True(objLocalDatabase.IsValidEmailAccount("N0CALL", "secret"))
        Assert.False(objLocalDatabase.IsValidEmailAccount("N0CALL", "wrong"))
        Assert.False(objLocalDatabase.IsValidEmailAccount("K9XYZ", "secret"))
        Assert.True(MailAccessControl.IsAccountAuthorized("n0call", "secret"))
    End Sub

End Class
