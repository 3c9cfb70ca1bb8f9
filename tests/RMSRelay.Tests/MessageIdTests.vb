''' <summary>
''' The rules the message and session jobs rest on: message IDs and the routed storage IDs that
''' name the stored messages, the secure-login answer, and the local network database.
''' </summary>
Public Class MessageIdTests

    <Fact>
    Public Sub RoutedStorageIdSplitsBackIntoItsParts()
        Dim strMid As String = RMS_Relay.Globals.GetNewRandomMid()
        Assert.Matches("^[A-Z0-9]{12}$", strMid)
        Assert.True(RMS_Relay.Globals.IsValidMessageId(strMid))

        ' Built the way LocalMessage builds it: MID, destination RMS and radio-only flag.
        Dim objMessage As New LocalMessage
        objMessage.MessageId = strMid
        objMessage.RMSDestination = "W1AW-10"
        objMessage.RoutingFlag = RMS_Relay.Globals.strHFOnlyFlag
        Dim strStorageId As String = objMessage.MessageIdRMS

        Assert.True(RMS_Relay.Globals.IsValidRoutedMessageStorageId(strStorageId))
        Assert.Equal(strMid, RMS_Relay.Globals.GetBaseMid(strStorageId))
        Assert.Equal("W1AW-10", RMS_Relay.Globals.GetMidRMS(strStorageId))
        Assert.Equal(RMS_Relay.Globals.strHFOnlyFlag, RMS_Relay.Globals.GetMidForwarding(strStorageId))
        Assert.False(RMS_Relay.Globals.IsValidRoutedMessageStorageId(strMid & "@..\W1AW"))
    End Sub

    <Fact>
    Public Sub ChallengeResponseMatchesTheStoredPasswordHash()
        Dim strChallenge As String = RMS_Relay.Globals.GetRandomChallengePhrase()
        Assert.Matches("^[0-9]+$", strChallenge)

        ' The answering side compares the ";PR:" answer with the hash its password table holds.
        Dim strStoredHash As String = New MD5lib.MD5().ChallengedPasswordString(strChallenge, "secret")
        Assert.Equal(strStoredHash, RMS_Relay.Globals.MakeChallengeResponse(strChallenge, "secret"))
        Assert.NotEqual(strStoredHash, RMS_Relay.Globals.MakeChallengeResponse(strChallenge, "wrong"))
    End Sub

    <Fact>
    Public Sub InitializeSQLdatabaseCreatesNetworkDbInTheDataFolder()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "RMSRelayDb" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strFolder)
        Try
            RMS_Relay.Globals.CloseSQLdatabase()
            RMS_Relay.Globals.strBaseCallsign = "N0CALL"
            RMS_Relay.Globals.strDataDirectory = strFolder & "Data\"
            RMS_Relay.Globals.strLogsDirectory = strFolder & "Logs\"

            Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(False))
            Assert.NotNull(RMS_Relay.Globals.objSQLdatabase)
            Assert.True(File.Exists(Path.Combine(strFolder, "Data", "Network.db")))

            RMS_Relay.Globals.CloseSQLdatabase()
            Assert.Null(RMS_Relay.Globals.objSQLdatabase)
        Finally
            RMS_Relay.Globals.CloseSQLdatabase()
            Try
                Directory.Delete(strFolder, True)
            Catch
            End Try
        End Try
    End Sub

End Class
