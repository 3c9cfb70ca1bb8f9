''' <summary>
''' Result codes that LocalMessage.BinaryInput returns and the session classes test: 1 a whole
''' message arrived with a good checksum, 2 a data block ended (a partial file may be flushed),
''' 3 the resume header block ended (the saved partial bytes may be injected).
''' </summary>
Public Enum CompressionResult
    Success = 1
    ReadFlush = 2
    ReadInject = 3
End Enum

''' <summary>
''' The B2 compressed-message codec: LZHUF, that is LZSS over a 4096-byte ring buffer with a
''' 60-byte lookahead, whose literals and match lengths are coded by an adaptive Huffman tree and
''' whose match positions are coded by a fixed prefix code for the upper 6 bits plus 6 plain bits.
''' The image is: [2-byte CRC-16, high byte first, only when blnCRC is set] [4-byte little-endian
''' uncompressed length] [coded bits, most significant bit first]. The CRC is CRC-16/XMODEM
''' (polynomial 0x1021, start 0) over every byte that follows it. The *NoCompression twins write
''' and read the same frame with the data stored as is.
''' Encode and EncodeNoCompression return the image length (above 0) or -1. Decode and
''' DecodeNoCompression return CompressionResult.Success (1) or a negative code: -1 bad frame or
''' coded data, -2 CRC mismatch, -3 length other than the expected one.
''' The Shared methods make a private instance for the tree state, so calls on different threads
''' do not share anything.
''' </summary>
Public Class Compression

#Region " Constants and state "

    Private Const intRingSize As Integer = 4096
    Private Const intRingMask As Integer = intRingSize - 1
    Private Const intLookahead As Integer = 60
    ''' <summary>
    ''' Matches of this length or shorter are sent as literals, so a match is 3 to 60 bytes.
    ''' </summary>
    Private Const intThreshold As Integer = 2
    ''' <summary>
    ''' Huffman symbols: 256 literals and one per match length 3 to 60 (256 to 313).
    ''' </summary>
    Private Const intSymbols As Integer = 256 - intThreshold + intLookahead
    Private Const intTreeSize As Integer = intSymbols * 2 - 1
    Private Const intRoot As Integer = intTreeSize - 1
    ''' <summary>
    ''' When the root count reaches this, every count is halved and the tree rebuilt.
    ''' </summary>
    Private Const intMaxFrequency As Integer = &H8000
    ''' <summary>
    ''' The farthest match the encoder uses. The ring positions beyond it still hold bytes the
    ''' decoder has not written when a stream starts.
    ''' </summary>
    Private Const intMaxDistance As Integer = intRingSize - intLookahead
    Private Const intMaxChainProbes As Integer = 256
    ''' <summary>
    ''' 50 MiB, the most a B2 transfer may bring in. A Decode without an expected size is held to it.
    ''' </summary>
    Private Const intMaxUncompressedSize As Integer = 52428800

    Private Const intResultBadData As Integer = -1
    Private Const intResultBadCRC As Integer = -2
    Private Const intResultBadLength As Integer = -3

    ''' <summary>
    ''' Code lengths of the upper 6 bits of a match position: 1 of 3 bits, 3 of 4, 8 of 5, 12 of 6,
    ''' 24 of 7 and 16 of 8. The codes are assigned canonically in that order.
    ''' </summary>
    Private Shared ReadOnly intPositionLength() As Integer = BuildPositionLengths()
    Private Shared ReadOnly intPositionCode() As Integer = BuildPositionCodes()
    ''' <summary>
    ''' Upper position bits for every 8-bit value whose leading bits are that code.
    ''' </summary>
    Private Shared ReadOnly intPositionLookup() As Integer = BuildPositionLookup()
    Private Shared ReadOnly intCrcTable() As Integer = BuildCrcTable()

    ' Adaptive Huffman tree. Nodes 0 to intRoot; a node whose son is intTreeSize or more is the
    ' leaf of symbol (son - intTreeSize). Children of a node are son and son + 1, so the low bit of
    ' a node index is its code bit. intFreq(intTreeSize) is a sentinel larger than any count.
    Private intFreq(intTreeSize) As Integer
    Private intParent(intTreeSize + intSymbols - 1) As Integer
    Private intSon(intTreeSize - 1) As Integer

    ' Bit writer; intCodeBits holds one symbol's path while it is written root end first.
    Private objOutput As MemoryStream
    Private intCodeBits(intTreeSize) As Integer
    Private intPutBuffer As Integer
    Private intPutCount As Integer

    ' Bit reader
    Private bytInput() As Byte
    Private intInputIndex As Integer
    Private intInputEnd As Integer
    Private intGetBuffer As Integer
    Private intGetCount As Integer
    Private intOverrunBytes As Integer

#End Region

#Region " Public methods "

    ''' <summary>
    ''' LZHUF-compresses bytIn into bytOut, with the CRC in front when blnCRC is set. Returns the
    ''' length of bytOut, or -1 after logging an exception.
    ''' </summary>
    Public Shared Function Encode(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean) As Integer
        Try
            If bytIn Is Nothing Then bytIn = New Byte() {}
            Dim objWork As New Compression
            Dim bytCoded() As Byte = objWork.EncodeBody(bytIn)
            bytOut = AddFrame(bytCoded, bytIn.Length, blnCRC)
            Return bytOut.Length
        Catch ex As Exception
            Exception("[Compression.Encode] " & ex.Message, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the same frame as Encode with the bytes stored uncompressed.
    ''' </summary>
    Public Shared Function EncodeNoCompression(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean) As Integer
        Try
            If bytIn Is Nothing Then bytIn = New Byte() {}
            bytOut = AddFrame(bytIn, bytIn.Length, blnCRC)
            Return bytOut.Length
        Catch ex As Exception
            Exception("[Compression.EncodeNoCompression] " & ex.Message, False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Checks the CRC (when blnCRC is set) and the embedded length, which must equal intSize when
    ''' intSize is above 0, then expands the coded data into bytOut. bytOut is set only on success.
    ''' </summary>
    Public Shared Function Decode(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean, intSize As Integer) As Integer
        Try
            Dim intStart As Integer
            Dim intLength As Integer
            Dim intResult As Integer = CheckFrame(bytIn, blnCRC, intSize, intStart, intLength)
            If intResult <> CompressionResult.Success Then Return intResult

            Dim objWork As New Compression
            Dim bytResult() As Byte = objWork.DecodeBody(bytIn, intStart, intLength)
            If bytResult Is Nothing Then Return intResultBadData
            bytOut = bytResult
            Return CompressionResult.Success
        Catch ex As Exception
            Exception("[Compression.Decode] " & ex.Message, False)
            Return intResultBadData
        End Try
    End Function

    ''' <summary>
    ''' Reads a frame written by EncodeNoCompression. The stored bytes must be exactly the
    ''' embedded length.
    ''' </summary>
    Public Shared Function DecodeNoCompression(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean, intSize As Integer) As Integer
        Try
            Dim intStart As Integer
            Dim intLength As Integer
            Dim intResult As Integer = CheckFrame(bytIn, blnCRC, intSize, intStart, intLength)
            If intResult <> CompressionResult.Success Then Return intResult
            If bytIn.Length - intStart <> intLength Then Return intResultBadLength

            Dim bytResult(intLength - 1) As Byte
            Array.Copy(bytIn, intStart, bytResult, 0, intLength)
            bytOut = bytResult
            Return CompressionResult.Success
        Catch ex As Exception
            Exception("[Compression.DecodeNoCompression] " & ex.Message, False)
            Return intResultBadData
        End Try
    End Function

#End Region

#Region " Frame and CRC "

    ''' <summary>
    ''' Puts [CRC] [length] in front of bytData. The CRC covers the length and the data.
    ''' </summary>
    Private Shared Function AddFrame(bytData() As Byte, intLength As Integer, blnCRC As Boolean) As Byte()
        Dim intHeader As Integer = If(blnCRC, 6, 4)
        Dim bytFrame(intHeader + bytData.Length - 1) As Byte
        Dim intPos As Integer = intHeader - 4
        bytFrame(intPos) = CByte(intLength And &HFF)
        bytFrame(intPos + 1) = CByte((intLength >> 8) And &HFF)
        bytFrame(intPos + 2) = CByte((intLength >> 16) And &HFF)
        bytFrame(intPos + 3) = CByte((intLength >> 24) And &HFF)
        Array.Copy(bytData, 0, bytFrame, intHeader, bytData.Length)
        If blnCRC Then
            Dim intCrc As Integer = Crc16(bytFrame, 2, bytFrame.Length - 2)
            bytFrame(0) = CByte((intCrc >> 8) And &HFF)
            bytFrame(1) = CByte(intCrc And &HFF)
        End If
        Return bytFrame
    End Function

    ''' <summary>
    ''' Validates the frame in front of the data and gives where the data starts and the embedded
    ''' length. Returns CompressionResult.Success or a negative code.
    ''' </summary>
    Private Shared Function CheckFrame(bytIn() As Byte, blnCRC As Boolean, intSize As Integer, ByRef intStart As Integer, ByRef intLength As Integer) As Integer
        intStart = If(blnCRC, 6, 4)
        If bytIn Is Nothing OrElse bytIn.Length < intStart Then Return intResultBadData
        If blnCRC Then
            Dim intStored As Integer = (CInt(bytIn(0)) << 8) Or bytIn(1)
            If Crc16(bytIn, 2, bytIn.Length - 2) <> intStored Then Return intResultBadCRC
        End If
        Dim intPos As Integer = intStart - 4
        Dim lngLength As Long = CLng(bytIn(intPos)) Or (CLng(bytIn(intPos + 1)) << 8) Or
                                (CLng(bytIn(intPos + 2)) << 16) Or (CLng(bytIn(intPos + 3)) << 24)
        If intSize > 0 Then
            If lngLength <> intSize Then Return intResultBadLength
        ElseIf lngLength > intMaxUncompressedSize Then
            Return intResultBadLength
        End If
        intLength = CInt(lngLength)
        Return CompressionResult.Success
    End Function

    ''' <summary>
    ''' CRC-16/XMODEM over intCount bytes from intOffset. "123456789" gives &amp;H31C3.
    ''' </summary>
    Private Shared Function Crc16(bytData() As Byte, intOffset As Integer, intCount As Integer) As Integer
        Dim intCrc As Integer = 0
        For intIndex As Integer = intOffset To intOffset + intCount - 1
            intCrc = ((intCrc << 8) And &HFFFF) Xor intCrcTable(((intCrc >> 8) Xor bytData(intIndex)) And &HFF)
        Next
        Return intCrc
    End Function

    Private Shared Function BuildCrcTable() As Integer()
        Dim intTable(255) As Integer
        For intIndex As Integer = 0 To 255
            Dim intCrc As Integer = intIndex << 8
            For intBit As Integer = 1 To 8
                If (intCrc And &H8000) <> 0 Then
                    intCrc = ((intCrc << 1) Xor &H1021) And &HFFFF
                Else
                    intCrc = (intCrc << 1) And &HFFFF
                End If
            Next
            intTable(intIndex) = intCrc
        Next
        Return intTable
    End Function

#End Region

#Region " Position code tables "

    Private Shared Function BuildPositionLengths() As Integer()
        Dim intLengths(63) As Integer
        For intIndex As Integer = 0 To 63
            Select Case intIndex
                Case 0 : intLengths(intIndex) = 3
                Case 1 To 3 : intLengths(intIndex) = 4
                Case 4 To 11 : intLengths(intIndex) = 5
                Case 12 To 23 : intLengths(intIndex) = 6
                Case 24 To 47 : intLengths(intIndex) = 7
                Case Else : intLengths(intIndex) = 8
            End Select
        Next
        Return intLengths
    End Function

    ''' <summary>
    ''' Canonical codes, left-aligned in 8 bits: 0x00, 0x20, 0x30, 0x40, 0x50, 0x58 … 0xFF.
    ''' </summary>
    Private Shared Function BuildPositionCodes() As Integer()
        Dim intLengths() As Integer = BuildPositionLengths()
        Dim intCodes(63) As Integer
        Dim intNext As Integer = 0
        For intIndex As Integer = 0 To 63
            intCodes(intIndex) = intNext
            intNext += 1 << (8 - intLengths(intIndex))
        Next
        Return intCodes
    End Function

    Private Shared Function BuildPositionLookup() As Integer()
        Dim intLengths() As Integer = BuildPositionLengths()
        Dim intCodes() As Integer = BuildPositionCodes()
        Dim intLookup(255) As Integer
        For intIndex As Integer = 0 To 63
            For intValue As Integer = intCodes(intIndex) To intCodes(intIndex) + (1 << (8 - intLengths(intIndex))) - 1
                intLookup(intValue) = intIndex
            Next
        Next
        Return intLookup
    End Function

#End Region

#Region " Adaptive Huffman tree "

    ''' <summary>
    ''' Every symbol starts with a count of 1; internal nodes are built pairwise above them.
    ''' </summary>
    Private Sub StartHuffman()
        For intIndex As Integer = 0 To intSymbols - 1
            intFreq(intIndex) = 1
            intSon(intIndex) = intIndex + intTreeSize
            intParent(intIndex + intTreeSize) = intIndex
        Next
        Dim intChild As Integer = 0
        Dim intNode As Integer = intSymbols
        While intNode <= intRoot
            intFreq(intNode) = intFreq(intChild) + intFreq(intChild + 1)
            intSon(intNode) = intChild
            intParent(intChild) = intNode
            intParent(intChild + 1) = intNode
            intChild += 2
            intNode += 1
        End While
        intFreq(intTreeSize) = &HFFFF
        intParent(intRoot) = 0
    End Sub

    ''' <summary>
    ''' Halves every leaf count and rebuilds the tree, keeping the counts in ascending order.
    ''' </summary>
    Private Sub Reconstruct()
        Dim intLeaf As Integer = 0
        For intNode As Integer = 0 To intTreeSize - 1
            If intSon(intNode) >= intTreeSize Then
                intFreq(intLeaf) = (intFreq(intNode) + 1) \ 2
                intSon(intLeaf) = intSon(intNode)
                intLeaf += 1
            End If
        Next

        Dim intChild As Integer = 0
        For intNode As Integer = intSymbols To intTreeSize - 1
            Dim intSum As Integer = intFreq(intChild) + intFreq(intChild + 1)
            Dim intPlace As Integer = intNode - 1
            While intSum < intFreq(intPlace)
                intPlace -= 1
            End While
            intPlace += 1
            Array.Copy(intFreq, intPlace, intFreq, intPlace + 1, intNode - intPlace)
            intFreq(intPlace) = intSum
            Array.Copy(intSon, intPlace, intSon, intPlace + 1, intNode - intPlace)
            intSon(intPlace) = intChild
            intChild += 2
        Next

        For intNode As Integer = 0 To intTreeSize - 1
            Dim intKid As Integer = intSon(intNode)
            intParent(intKid) = intNode
            If intKid < intTreeSize Then intParent(intKid + 1) = intNode
        Next
    End Sub

    ''' <summary>
    ''' Counts one more use of intSymbol and moves each node on its path up past nodes with lower
    ''' counts, so the tree stays ordered.
    ''' </summary>
    Private Sub UpdateTree(intSymbol As Integer)
        If intFreq(intRoot) = intMaxFrequency Then Reconstruct()

        Dim intNode As Integer = intParent(intSymbol + intTreeSize)
        Do
            intFreq(intNode) += 1
            Dim intCount As Integer = intFreq(intNode)
            Dim intSwap As Integer = intNode + 1
            If intCount > intFreq(intSwap) Then
                Do
                    intSwap += 1
                Loop While intCount > intFreq(intSwap)
                intSwap -= 1
                intFreq(intNode) = intFreq(intSwap)
                intFreq(intSwap) = intCount

                Dim intKid As Integer = intSon(intNode)
                intParent(intKid) = intSwap
                If intKid < intTreeSize Then intParent(intKid + 1) = intSwap
                Dim intOtherKid As Integer = intSon(intSwap)
                intSon(intSwap) = intKid
                intParent(intOtherKid) = intNode
                If intOtherKid < intTreeSize Then intParent(intOtherKid + 1) = intNode
                intSon(intNode) = intOtherKid
                intNode = intSwap
            End If
            intNode = intParent(intNode)
        Loop While intNode <> 0
    End Sub

#End Region

#Region " Encoder "

    ''' <summary>
    ''' Codes bytData without the frame. The data is matched as if it followed 4036 spaces, which
    ''' is how the decoder's ring buffer starts.
    ''' </summary>
    Private Function EncodeBody(bytData() As Byte) As Byte()
        objOutput = New MemoryStream
        intPutBuffer = 0
        intPutCount = 0
        If bytData.Length = 0 Then Return objOutput.ToArray

        StartHuffman()

        Dim intStart As Integer = intMaxDistance
        Dim bytText(intStart + bytData.Length - 1) As Byte
        For intIndex As Integer = 0 To intStart - 1
            bytText(intIndex) = 32
        Next
        Array.Copy(bytData, 0, bytText, intStart, bytData.Length)

        Dim intHead(65535) As Integer
        For intIndex As Integer = 0 To 65535
            intHead(intIndex) = -1
        Next
        Dim intPrevious(intRingSize - 1) As Integer

        For intIndex As Integer = 0 To intStart - 1
            InsertPosition(bytText, intIndex, intHead, intPrevious)
        Next

        Dim intCurrent As Integer = intStart
        While intCurrent < bytText.Length
            Dim intMaxLength As Integer = Math.Min(intLookahead, bytText.Length - intCurrent)
            Dim intBestLength As Integer = 0
            Dim intBestDistance As Integer = 0

            If intMaxLength > intThreshold Then
                Dim intCandidate As Integer = intHead(HashAt(bytText, intCurrent))
                Dim intProbes As Integer = 0
                While intCandidate >= 0 AndAlso intProbes < intMaxChainProbes
                    Dim intDistance As Integer = intCurrent - intCandidate
                    If intDistance > intMaxDistance OrElse intDistance <= 0 Then Exit While
                    If bytText(intCandidate + intBestLength) = bytText(intCurrent + intBestLength) Then
                        Dim intLength As Integer = 0
                        While intLength < intMaxLength AndAlso bytText(intCandidate + intLength) = bytText(intCurrent + intLength)
                            intLength += 1
                        End While
                        If intLength > intBestLength Then
                            intBestLength = intLength
                            intBestDistance = intDistance
                            If intLength = intMaxLength Then Exit While
                        End If
                    End If
                    Dim intOlder As Integer = intPrevious(intCandidate And intRingMask)
                    If intOlder >= intCandidate Then Exit While
                    intCandidate = intOlder
                    intProbes += 1
                End While
            End If

            If intBestLength > intThreshold Then
                EncodeSymbol(255 - intThreshold + intBestLength)
                EncodePosition(intBestDistance - 1)
                For intIndex As Integer = intCurrent To intCurrent + intBestLength - 1
                    InsertPosition(bytText, intIndex, intHead, intPrevious)
                Next
                intCurrent += intBestLength
            Else
                EncodeSymbol(bytText(intCurrent))
                InsertPosition(bytText, intCurrent, intHead, intPrevious)
                intCurrent += 1
            End If
        End While

        If intPutCount > 0 Then
            objOutput.WriteByte(CByte((intPutBuffer << (8 - intPutCount)) And &HFF))
        End If
        Return objOutput.ToArray
    End Function

    Private Shared Function HashAt(bytText() As Byte, intPos As Integer) As Integer
        Return ((CInt(bytText(intPos)) << 8) Xor (CInt(bytText(intPos + 1)) << 4) Xor bytText(intPos + 2)) And &HFFFF
    End Function

    Private Shared Sub InsertPosition(bytText() As Byte, intPos As Integer, intHead() As Integer, intPrevious() As Integer)
        If intPos + 2 >= bytText.Length Then Return
        Dim intHash As Integer = HashAt(bytText, intPos)
        intPrevious(intPos And intRingMask) = intHead(intHash)
        intHead(intHash) = intPos
    End Sub

    ''' <summary>
    ''' Writes the path from the root to the symbol's leaf, root end first, then updates the tree.
    ''' </summary>
    Private Sub EncodeSymbol(intSymbol As Integer)
        Dim intDepth As Integer = 0
        Dim intNode As Integer = intParent(intSymbol + intTreeSize)
        Do
            intCodeBits(intDepth) = intNode And 1
            intDepth += 1
            intNode = intParent(intNode)
        Loop While intNode <> intRoot
        For intIndex As Integer = intDepth - 1 To 0 Step -1
            PutBits(intCodeBits(intIndex), 1)
        Next
        UpdateTree(intSymbol)
    End Sub

    Private Sub EncodePosition(intPosition As Integer)
        Dim intUpper As Integer = intPosition >> 6
        Dim intLength As Integer = intPositionLength(intUpper)
        PutBits(intPositionCode(intUpper) >> (8 - intLength), intLength)
        PutBits(intPosition And &H3F, 6)
    End Sub

    ''' <summary>
    ''' Appends the low intCount bits of intValue, most significant first.
    ''' </summary>
    Private Sub PutBits(intValue As Integer, intCount As Integer)
        For intBit As Integer = intCount - 1 To 0 Step -1
            intPutBuffer = (intPutBuffer << 1) Or ((intValue >> intBit) And 1)
            intPutCount += 1
            If intPutCount = 8 Then
                objOutput.WriteByte(CByte(intPutBuffer And &HFF))
                intPutBuffer = 0
                intPutCount = 0
            End If
        Next
    End Sub

#End Region

#Region " Decoder "

    ''' <summary>
    ''' Expands intLength bytes from the coded data at intStart. Returns Nothing when the data runs
    ''' out or a match would pass the expected length.
    ''' </summary>
    Private Function DecodeBody(bytData() As Byte, intStart As Integer, intLength As Integer) As Byte()
        Dim bytResult(intLength - 1) As Byte
        If intLength = 0 Then Return bytResult

        bytInput = bytData
        intInputIndex = intStart
        intInputEnd = bytData.Length
        intGetBuffer = 0
        intGetCount = 0
        intOverrunBytes = 0
        StartHuffman()

        Dim bytRing(intRingSize - 1) As Byte
        For intIndex As Integer = 0 To intMaxDistance - 1
            bytRing(intIndex) = 32
        Next
        Dim intWrite As Integer = intMaxDistance

        Dim intCount As Integer = 0
        While intCount < intLength
            Dim intSymbol As Integer = DecodeSymbol()
            If intSymbol < 256 Then
                bytResult(intCount) = CByte(intSymbol)
                bytRing(intWrite) = CByte(intSymbol)
                intWrite = (intWrite + 1) And intRingMask
                intCount += 1
            Else
                Dim intFrom As Integer = (intWrite - DecodePosition() - 1) And intRingMask
                Dim intMatch As Integer = intSymbol - 255 + intThreshold
                If intCount + intMatch > intLength Then Return Nothing
                For intIndex As Integer = 0 To intMatch - 1
                    Dim bytByte As Byte = bytRing((intFrom + intIndex) And intRingMask)
                    bytResult(intCount) = bytByte
                    bytRing(intWrite) = bytByte
                    intWrite = (intWrite + 1) And intRingMask
                    intCount += 1
                Next
            End If
            ' A good stream never needs more than the last byte's padding bits.
            If intOverrunBytes > 2 Then Return Nothing
        End While
        Return bytResult
    End Function

    Private Function DecodeSymbol() As Integer
        Dim intNode As Integer = intSon(intRoot)
        While intNode < intTreeSize
            intNode = intSon(intNode + GetBit())
        End While
        Dim intSymbol As Integer = intNode - intTreeSize
        UpdateTree(intSymbol)
        Return intSymbol
    End Function

    ''' <summary>
    ''' Reads 8 bits to find the upper-position code, then the bits still missing from the 6 low
    ''' bits.
    ''' </summary>
    Private Function DecodePosition() As Integer
        Dim intValue As Integer = GetBits(8)
        Dim intUpper As Integer = intPositionLookup(intValue)
        Dim intLength As Integer = intPositionLength(intUpper)
        Dim intLower As Integer = ((intValue << (intLength - 2)) Or GetBits(intLength - 2)) And &H3F
        Return (intUpper << 6) Or intLower
    End Function

    Private Function GetBits(intCount As Integer) As Integer
        Dim intValue As Integer = 0
        For intIndex As Integer = 1 To intCount
            intValue = (intValue << 1) Or GetBit()
        Next
        Return intValue
    End Function

    ''' <summary>
    ''' Next bit, most significant first. Past the end it gives 0 bits and counts the overrun.
    ''' </summary>
    Private Function GetBit() As Integer
        If intGetCount = 0 Then
            If intInputIndex < intInputEnd Then
                intGetBuffer = bytInput(intInputIndex)
                intInputIndex += 1
            Else
                intGetBuffer = 0
                intOverrunBytes += 1
            End If
            intGetCount = 8
        End If
        intGetCount -= 1
        Return (intGetBuffer >> intGetCount) And 1
    End Function

#End Region

End Class
