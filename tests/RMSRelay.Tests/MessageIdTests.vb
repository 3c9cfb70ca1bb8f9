''' <summary>
''' The rules the message and session jobs rest on: message IDs and the routed storage IDs that
''' name the stored messages, the secure-login answer, and the local network database.
''' </summary>
Public Class MessageIdTests

    <Fact>
    Public Sub RoutedStorageIdSplitsBackIntoItsParts()
        Dim strMid As String = Globals.GetNewRandomMid()
        Assert.Matches("^[A-Z0-9]{12}$", strMid)
        Assert.True(Globals.IsValidMessageId(strMid))

        ' Built the way LocalMessage builds it: MID, destination RMS and radio-only flag.
        Dim objMessage As New LocalMessage
        objMessage.MessageId = strMid
        objMessage.RMSDestination = "W1AW-10"
        objMessage.RoutingFlag = Globals.strHFOnlyFlag
        Dim strStorageId As String = objMessage.MessageIdRMS

        Assert.True(Globals.IsValidRoutedMessageStorageId(strStorageId))
        Assert.Equal(strMid, Globals.GetBaseMid(strStorageId))
        Assert.Equal("W1AW-10", Globals.GetMidRMS(strStorageId))
        Assert.Equal(Globals.strHFOnlyFlag, Globals.GetMidForwarding(strStorageId))
        Assert.False(Globals.IsValidRoutedMessageStorageId(strMid & "@..\W1AW"))
    End Sub

    <Fact>
    Public Sub ChallengeResponseMatchesTheStoredPasswordHash()
        Dim strChallenge As String = Globals.GetRandomChallengePhrase()
        Assert.Matches("^[0-9]+$", strChallenge)

        ' The answering side compares the ";PR:" answer with the hash its password table holds.
        Dim strStoredHash As String = New MD5lib.MD5().ChallengedPasswordString(strChallenge, "secret")
        Assert.Equal(strStoredHash, Globals.MakeChallengeResponse(strChallenge, "secret"))
        Assert.NotEqual(strStoredHash, Globals.MakeChallengeResponse(strChallenge, "wrong"))
    End Sub

    <Fact>
    Public Sub InitializeSQLdatabaseCreatesNetworkDbInTheDataFolder()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "RMSRelayDb" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strFolder)
        Try
            Globals.CloseSQLdatabase()
            Globals.strBaseCallsign = "N0CALL"
            Globals.strDataDirectory = strFolder & "Data\"
            Globals.strLogsDirectory = strFolder & "Logs\"

            Assert.True(Globals.InitializeSQLdatabase(False))
            Assert.NotNull(Globals.objSQLdatabase)
            Assert.True(File.Exists(Path.Combine(strFolder, "Data", "Network.db")))

            Globals.CloseSQLdatabase()
            Assert.Null(Globals.objSQLdatabase)
        Finally
            Globals.CloseSQLdatabase()
            Try
                Directory.Delete(strFolder, True)
            Catch
            End Try
        End Try
    End Sub

End Class
