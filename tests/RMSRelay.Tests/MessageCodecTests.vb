''' <summary>
''' The B2 message codec as the sessions use it: LocalMessage packs a message for B2 (Compression,
''' the framed blocks), reads one back byte by byte as LocalConnection does, and turns it into MIME
''' and back; ProcessFWlist reads the ";FW:" line a client sends before its SID.
''' </summary>
Public Class MessageCodecTests

    Private Shared ReadOnly bytAttachment() As Byte = Enumerable.Range(0, 600).Select(Function(i) CByte((i * 7) Mod 256)).ToArray

    Private Shared Function NewMessage() As LocalMessage
        LocalDatabaseTests.OpenStore()
        Dim objMessage As New LocalMessage
        objMessage.SetMessageID("CODECTEST001")
        objMessage.SetSender("K1ABC")
        objMessage.AddAddress("N0CALL")
        objMessage.SetSubject("Codec test")
        objMessage.SetBody("First line" & vbCrLf & "Second line")
        objMessage.Attachments.Add(New RMS_Relay.Globals.Attachment With {.FileName = "data.bin", .Image = bytAttachment})
        Return objMessage
    End Function

    ''' <summary>
    ''' Feeds the framed transfer image to a new message, as LocalConnection.B2MessageInbound does
    ''' with the bytes of an accepted proposal, and returns the parser's last result.
    ''' </summary>
    Private Shared Function Receive(bytFramed() As Byte, strProposal As String, ByRef objReceived As LocalMessage) As Integer
        Dim strField() As String = strProposal.Split(" "c)
        objReceived = New LocalMessage
        objReceived.MessageIdRMS = strField(2)
        objReceived.intUncompressedSize = CInt(strField(3))
        Dim intResult As Integer = 0
        For Each bytByte As Byte In bytFramed
            intResult = objReceived.BinaryInput(bytByte)
            If intResult = CompressionResult.Success OrElse intResult < 0 Then Exit For
        Next
        Return intResult
    End Function

    <Fact>
    Public Sub MessageWithAttachmentIsPackedForB2AndUnpackedEqual()
        Dim objSent As LocalMessage = NewMessage()
        Dim strProposal As String = objSent.B2Proposal()
        Dim objReceived As LocalMessage = Nothing
        Assert.Equal(CompressionResult.Success, Receive(objSent.B2Output(0), strProposal, objReceived))
        Assert.True(objReceived.Decompress(True, "test"))
        Assert.True(objReceived.DecodeB2Message())

        ' Through MIME (how it is stored) and packed for B2 again.
        Assert.True(objReceived.EncodeMime())
        Dim objStored As New LocalMessage With {.Mime = objReceived.Mime}
        Assert.True(objStored.DecodeMime())
        Dim strAgain As String = objStored.B2Proposal()
        Dim objFinal As LocalMessage = Nothing
        Assert.Equal(CompressionResult.Success, Receive(objStored.B2Output(0), strAgain, objFinal))
        Assert.True(objFinal.Decompress(True, "test"))
        Assert.True(objFinal.DecodeB2Message())

        For Each objMessage As LocalMessage In {objReceived, objStored, objFinal}
            Assert.Equal("CODECTEST001", objMessage.MessageId)
            Assert.Equal("K1ABC", objMessage.Sender.RadioAddress)
            Assert.Equal({"N0CALL"}, objMessage.ToAddresses)
            Assert.Equal("Codec test", objMessage.Subject)
            Assert.Equal("First line" & vbCrLf & "Second line", objMessage.Body)
            Assert.Equal("data.bin", objMessage.Attachments.Single.FileName)
            Assert.Equal(bytAttachment, objMessage.Attachments.Single.Image)
        Next
    End Sub

    <Fact>
    Public Sub SizeIsKnownBeforeTheProposalAndAnOverlongSubjectIsRefused()
        ' Route selection reads the size before any proposal is made.
        Assert.True(NewMessage().CompressedSize > 1)

        ' The frame's header length is one byte, so this subject cannot be framed.
        Dim objLong As LocalMessage = NewMessage()
        objLong.SetSubject(New String("x"c, 300))
        objLong.B2Proposal()
        Assert.Equal(1, objLong.B2Output(0).Length)
    End Sub

    <Fact>
    Public Sub CorruptedCrcIsRejectedWhenDecompressing()
        Dim objSent As LocalMessage = NewMessage()
        Dim strProposal As String = objSent.B2Proposal()
        Dim bytFramed() As Byte = objSent.B2Output(0)
        ' SOH, header length, header, STX, block length: then the CRC's first byte. The block
        ' checksum at the end is mended so that only the CRC tells.
        Dim intCrc As Integer = 2 + bytFramed(1) + 2
        bytFramed(intCrc) = CByte((bytFramed(intCrc) + 1) And &HFF)
        bytFramed(bytFramed.Length - 1) = CByte((bytFramed(bytFramed.Length - 1) + 255) And &HFF)

        Dim objReceived As LocalMessage = Nothing
        Assert.Equal(CompressionResult.Success, Receive(bytFramed, strProposal, objReceived))
        Assert.False(objReceived.Decompress(True, "test"))
    End Sub

    <Fact>
    Public Sub FWlineGivesOneEntryPerCallsign()
        Dim lstEntries As List(Of RMS_Relay.Globals.FWentry) = ProcessFWlist(";FW: k1abc N0CALL|12345678 X*Y")
        Assert.Equal({"K1ABC", "N0CALL", "X*Y"}, lstEntries.Select(Function(e) e.strCallsign).ToArray)
        Assert.Equal("", lstEntries(0).strStatus)
        Assert.Equal("", lstEntries(1).strStatus)
        Assert.NotEqual("", lstEntries(2).strStatus)
    End Sub

End Class
