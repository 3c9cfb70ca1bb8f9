''' <summary>
''' Splits a MIME message (RFC 5322, RFC 2045, 2046) into its header fields, its text body and its
''' attachments. The first text/plain part that is not marked as an attachment and has no file
''' name is the body; every other leaf part is an attachment. Of a multipart/alternative only the
''' text/plain part (or else the first part) is used. Base64 and quoted-printable parts are
''' decoded, and text is turned into a string by its charset. RFC 2047 encoded words in the header
''' and in file names are decoded as well.
''' </summary>
Public Class MimeDecoder

    ''' <summary>
    ''' Nested multiparts deeper than this are kept whole as attachments.
    ''' </summary>
    Private Const intMaxPartDepth As Integer = 10

    Private strHeader As String = ""
    Private strBody As String = ""
    Private lstAttachments As New List(Of Globals.Attachment)
    Private blnBodyFound As Boolean = False

    ''' <summary>
    ''' The message's header fields, folded lines kept, each ending in CRLF. MIME-Version and
    ''' Content-* fields are left out, and encoded words are decoded (control characters in them
    ''' become spaces).
    ''' </summary>
    Public ReadOnly Property Header As String
        Get
            Return strHeader
        End Get
    End Property

    Public ReadOnly Property Body As String
        Get
            Return strBody
        End Get
    End Property

    Public ReadOnly Property AttachmentCollection As List(Of Globals.Attachment)
        Get
            Return lstAttachments
        End Get
    End Property

    ''' <summary>
    ''' Decodes strMime into Header, Body and AttachmentCollection. Returns False for an empty
    ''' message or after logging an exception.
    ''' </summary>
    Public Function DecodeMime(strMime As String) As Boolean
        Try
            strHeader = ""
            strBody = ""
            lstAttachments.Clear()
            blnBodyFound = False
            If String.IsNullOrEmpty(strMime) Then Return False

            ' A message stored with bare LF line ends is read as if they were CR LF.
            If Not strMime.Contains(vbCrLf) Then strMime = strMime.Replace(vbLf, vbCrLf)

            Dim strHeaderText As String = ""
            Dim strBodyText As String = ""
            SplitEntity(strMime, strHeaderText, strBodyText)

            Dim sbdHeader As New StringBuilder
            For Each strField As String In GetFields(strHeaderText)
                Dim strName As String = FieldName(strField)
                If strName.Equals("MIME-Version", StringComparison.OrdinalIgnoreCase) OrElse
                   strName.StartsWith("Content-", StringComparison.OrdinalIgnoreCase) Then Continue For
                sbdHeader.Append(DecodeEncodedWords(strField) & vbCrLf)
            Next
            strHeader = sbdHeader.ToString

            ProcessEntity(strHeaderText, strBodyText, 0)
            Return True
        Catch ex As Exception
            Exception("[MimeDecoder.DecodeMime] " & ex.Message, False)
            Return False
        End Try
    End Function

    Public Sub Close()
        If lstAttachments IsNot Nothing Then lstAttachments.Clear()
        strHeader = ""
        strBody = ""
    End Sub

#Region " Entities and parts "

    ''' <summary>
    ''' Header text is everything before the first empty line, body text everything after it. An
    ''' entity that starts with an empty line has no header; one without any has no body.
    ''' </summary>
    Private Shared Sub SplitEntity(strEntity As String, ByRef strHeaderText As String, ByRef strBodyText As String)
        If strEntity.StartsWith(vbCrLf) Then
            strHeaderText = ""
            strBodyText = strEntity.Substring(2)
            Return
        End If
        Dim intBlank As Integer = strEntity.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        If intBlank < 0 Then
            strHeaderText = strEntity
            strBodyText = ""
        Else
            strHeaderText = strEntity.Substring(0, intBlank)
            strBodyText = strEntity.Substring(intBlank + 4)
        End If
    End Sub

    Private Sub ProcessEntity(strHeaderText As String, strBodyText As String, intDepth As Integer)
        Dim strMediaType As String = ""
        Dim dicType As Dictionary(Of String, String) = ParseParameters(GetFieldValue(strHeaderText, "Content-Type"), strMediaType)
        If strMediaType = "" Then strMediaType = "text/plain"

        If strMediaType.StartsWith("multipart/") AndAlso dicType.ContainsKey("boundary") AndAlso intDepth < intMaxPartDepth Then
            Dim lstParts As List(Of String) = SplitMultipart(strBodyText, dicType("boundary"))
            If strMediaType = "multipart/alternative" AndAlso lstParts.Count > 0 Then
                Dim strChosen As String = lstParts(0)
                For Each strPart As String In lstParts
                    Dim strPartHeader As String = ""
                    Dim strPartBody As String = ""
                    SplitEntity(strPart, strPartHeader, strPartBody)
                    Dim strPartType As String = ""
                    ParseParameters(GetFieldValue(strPartHeader, "Content-Type"), strPartType)
                    If strPartType = "" OrElse strPartType = "text/plain" Then
                        strChosen = strPart
                        Exit For
                    End If
                Next
                lstParts = New List(Of String) From {strChosen}
            End If
            For Each strPart As String In lstParts
                Dim strPartHeader As String = ""
                Dim strPartBody As String = ""
                SplitEntity(strPart, strPartHeader, strPartBody)
                ProcessEntity(strPartHeader, strPartBody, intDepth + 1)
            Next
            Return
        End If

        Dim strEncoding As String = GetFieldValue(strHeaderText, "Content-Transfer-Encoding").Trim.ToLower
        Dim strDisposition As String = ""
        Dim dicDisposition As Dictionary(Of String, String) = ParseParameters(GetFieldValue(strHeaderText, "Content-Disposition"), strDisposition)
        Dim strFileName As String = GetParameter(dicDisposition, "filename")
        If strFileName = "" Then strFileName = GetParameter(dicType, "name")
        strFileName = CleanFileName(strFileName)

        If strMediaType = "text/plain" AndAlso strDisposition <> "attachment" AndAlso strFileName = "" AndAlso Not blnBodyFound Then
            If strEncoding = "base64" OrElse strEncoding = "quoted-printable" Then
                Dim strCharset As String = ""
                If dicType.ContainsKey("charset") Then strCharset = dicType("charset")
                strBody = GetCharsetEncoding(strCharset).GetString(DecodeTransfer(strBodyText, strEncoding))
            Else
                strBody = strBodyText
            End If
            blnBodyFound = True
        Else
            If strFileName = "" Then strFileName = "attachment" & (lstAttachments.Count + 1).ToString & ExtensionFor(strMediaType)
            Dim objAttachment As New Globals.Attachment With {.FileName = strFileName, .Image = DecodeTransfer(strBodyText, strEncoding)}
            lstAttachments.Add(objAttachment)
        End If
    End Sub

    ''' <summary>
    ''' The parts between "--boundary" lines, up to "--boundary--". The line break before each
    ''' delimiter belongs to the delimiter, so it is not part of the text.
    ''' </summary>
    Private Shared Function SplitMultipart(strBodyText As String, strBoundary As String) As List(Of String)
        Dim lstParts As New List(Of String)
        Dim strDelimiter As String = "--" & strBoundary
        Dim lstLines As List(Of String) = Nothing
        For Each strLine As String In strBodyText.Split(New String() {vbCrLf}, StringSplitOptions.None)
            If strLine.StartsWith(strDelimiter, StringComparison.Ordinal) Then
                Dim strRest As String = strLine.Substring(strDelimiter.Length).TrimEnd(" "c, ControlChars.Tab)
                If strRest = "" OrElse strRest = "--" Then
                    If lstLines IsNot Nothing Then lstParts.Add(String.Join(vbCrLf, lstLines))
                    If strRest = "--" Then Return lstParts
                    lstLines = New List(Of String)
                    Continue For
                End If
            End If
            If lstLines IsNot Nothing Then lstLines.Add(strLine)
        Next
        ' A message cut off before its closing delimiter keeps the part it was in.
        If lstLines IsNot Nothing Then lstParts.Add(String.Join(vbCrLf, lstLines))
        Return lstParts
    End Function

    Private Shared Function ExtensionFor(strMediaType As String) As String
        Select Case strMediaType
            Case "text/plain" : Return ".txt"
            Case "text/html" : Return ".html"
            Case "message/rfc822" : Return ".eml"
            Case Else : Return ".bin"
        End Select
    End Function

    ''' <summary>
    ''' Keeps only the last path element and drops control characters. "." and ".." give "".
    ''' </summary>
    Private Shared Function CleanFileName(strName As String) As String
        Dim intSlash As Integer = strName.LastIndexOfAny(New Char() {"\"c, "/"c})
        If intSlash >= 0 Then strName = strName.Substring(intSlash + 1)
        Dim sbdName As New StringBuilder
        For Each chrNext As Char In strName
            If Not Char.IsControl(chrNext) Then sbdName.Append(chrNext)
        Next
        strName = sbdName.ToString.Trim
        If strName = "." OrElse strName = ".." Then Return ""
        Return strName
    End Function

#End Region

#Region " Header fields and parameters "

    ''' <summary>
    ''' The header's fields, each with its folded continuation lines and their CR LF kept.
    ''' </summary>
    Private Shared Function GetFields(strHeaderText As String) As List(Of String)
        Dim lstFields As New List(Of String)
        If strHeaderText = "" Then Return lstFields
        For Each strLine As String In strHeaderText.Split(New String() {vbCrLf}, StringSplitOptions.None)
            If (strLine.StartsWith(" ") OrElse strLine.StartsWith(vbTab)) AndAlso lstFields.Count > 0 Then
                lstFields(lstFields.Count - 1) &= vbCrLf & strLine
            ElseIf strLine <> "" Then
                lstFields.Add(strLine)
            End If
        Next
        Return lstFields
    End Function

    Private Shared Function FieldName(strField As String) As String
        Dim intColon As Integer = strField.IndexOf(":"c)
        If intColon <= 0 Then Return ""
        Return strField.Substring(0, intColon).Trim
    End Function

    ''' <summary>
    ''' The unfolded value of the first field named strName, or "".
    ''' </summary>
    Private Shared Function GetFieldValue(strHeaderText As String, strName As String) As String
        For Each strField As String In GetFields(strHeaderText)
            If FieldName(strField).Equals(strName, StringComparison.OrdinalIgnoreCase) Then
                Return strField.Substring(strField.IndexOf(":"c) + 1).Replace(vbCrLf, "").Trim
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Splits "type/subtype; a=b; c=""d;e""" at semicolons outside quotes. strMain gets the first
    ''' item in lower case; the result maps each lower-case parameter name to its unquoted value.
    ''' </summary>
    Private Shared Function ParseParameters(strValue As String, ByRef strMain As String) As Dictionary(Of String, String)
        Dim dicParameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim lstItems As New List(Of String)
        Dim sbdItem As New StringBuilder
        Dim blnQuoted As Boolean = False
        Dim intIndex As Integer = 0
        While intIndex < strValue.Length
            Dim chrNext As Char = strValue(intIndex)
            If blnQuoted AndAlso chrNext = "\"c AndAlso intIndex + 1 < strValue.Length Then
                sbdItem.Append(chrNext).Append(strValue(intIndex + 1))
                intIndex += 1
            ElseIf chrNext = """"c Then
                blnQuoted = Not blnQuoted
                sbdItem.Append(chrNext)
            ElseIf chrNext = ";"c AndAlso Not blnQuoted Then
                lstItems.Add(sbdItem.ToString)
                sbdItem.Length = 0
            Else
                sbdItem.Append(chrNext)
            End If
            intIndex += 1
        End While
        lstItems.Add(sbdItem.ToString)

        strMain = lstItems(0).Trim.ToLower
        For intItem As Integer = 1 To lstItems.Count - 1
            Dim strItem As String = lstItems(intItem).Trim
            Dim intEquals As Integer = strItem.IndexOf("="c)
            If intEquals <= 0 Then Continue For
            Dim strName As String = strItem.Substring(0, intEquals).Trim.ToLower
            Dim strParameter As String = strItem.Substring(intEquals + 1).Trim
            If strParameter.Length >= 2 AndAlso strParameter.StartsWith("""") AndAlso strParameter.EndsWith("""") Then
                Dim sbdValue As New StringBuilder
                Dim intChar As Integer = 1
                While intChar < strParameter.Length - 1
                    ' Only \" and \\ are read as escapes, so a Windows path sent unescaped keeps its
                    ' separators (CleanFileName then keeps the last element).
                    If strParameter(intChar) = "\"c AndAlso intChar + 1 < strParameter.Length - 1 AndAlso
                       (strParameter(intChar + 1) = """"c OrElse strParameter(intChar + 1) = "\"c) Then intChar += 1
                    sbdValue.Append(strParameter(intChar))
                    intChar += 1
                End While
                strParameter = sbdValue.ToString
            End If
            If Not dicParameters.ContainsKey(strName) Then dicParameters.Add(strName, strParameter)
        Next
        Return dicParameters
    End Function

    ''' <summary>
    ''' A parameter in any of its forms: plain (encoded words decoded), RFC 2231 "name*=charset'lang'%XX",
    ''' or RFC 2231 continuations "name*0", "name*1*", ... Returns "" when absent.
    ''' </summary>
    Private Shared Function GetParameter(dicParameters As Dictionary(Of String, String), strName As String) As String
        If dicParameters.ContainsKey(strName) Then Return DecodeEncodedWords(dicParameters(strName))
        If dicParameters.ContainsKey(strName & "*") Then Return DecodeExtendedValue(dicParameters(strName & "*"))

        ' Continuations are gathered in percent-encoded form, so plain and extended pieces join.
        Dim sbdValue As New StringBuilder
        Dim blnExtended As Boolean = False
        For intPiece As Integer = 0 To 99
            If dicParameters.ContainsKey(strName & "*" & intPiece.ToString & "*") Then
                blnExtended = True
                sbdValue.Append(dicParameters(strName & "*" & intPiece.ToString & "*"))
            ElseIf dicParameters.ContainsKey(strName & "*" & intPiece.ToString) Then
                sbdValue.Append(dicParameters(strName & "*" & intPiece.ToString).Replace("%", "%25"))
            Else
                Exit For
            End If
        Next
        If Not blnExtended Then Return sbdValue.ToString.Replace("%25", "%")
        If sbdValue.ToString.Split("'"c).Length < 3 Then Return DecodeExtendedValue("utf-8''" & sbdValue.ToString)
        Return DecodeExtendedValue(sbdValue.ToString)
    End Function

    ''' <summary>
    ''' Decodes "charset'language'text%XX" (RFC 2231).
    ''' </summary>
    Private Shared Function DecodeExtendedValue(strValue As String) As String
        Dim strCharset As String = ""
        Dim intFirst As Integer = strValue.IndexOf("'"c)
        Dim intSecond As Integer = If(intFirst >= 0, strValue.IndexOf("'"c, intFirst + 1), -1)
        If intSecond > intFirst Then
            strCharset = strValue.Substring(0, intFirst)
            strValue = strValue.Substring(intSecond + 1)
        End If
        Dim objBytes As New MemoryStream
        Dim intIndex As Integer = 0
        While intIndex < strValue.Length
            If strValue(intIndex) = "%"c AndAlso IsHexPair(strValue, intIndex + 1) Then
                objBytes.WriteByte(Convert.ToByte(strValue.Substring(intIndex + 1, 2), 16))
                intIndex += 3
            Else
                WriteCharBytes(objBytes, strValue(intIndex))
                intIndex += 1
            End If
        End While
        Return GetCharsetEncoding(strCharset).GetString(objBytes.ToArray)
    End Function

    ''' <summary>
    ''' Replaces RFC 2047 encoded words ("=?charset?B?...?=" or "=?charset?Q?...?=") by their text.
    ''' White space between two encoded words is dropped. Control characters in the decoded text
    ''' become spaces, so a decoded value can never start a new header line.
    ''' </summary>
    Private Shared Function DecodeEncodedWords(strText As String) As String
        If Not strText.Contains("=?") Then Return strText
        Const strWord As String = "=\?([^?\s]+)\?([BbQq])\?([^?\s]*)\?="
        strText = System.Text.RegularExpressions.Regex.Replace(strText, "(" & strWord & ")\s+(?==\?[^?\s]+\?[BbQq]\?[^?\s]*\?=)", "$1")
        Return System.Text.RegularExpressions.Regex.Replace(strText, strWord,
            Function(objMatch As System.Text.RegularExpressions.Match) As String
                Try
                    Dim strCharset As String = objMatch.Groups(1).Value
                    Dim intStar As Integer = strCharset.IndexOf("*"c)
                    If intStar >= 0 Then strCharset = strCharset.Substring(0, intStar)
                    Dim bytWord() As Byte
                    If objMatch.Groups(2).Value.ToUpper = "B" Then
                        bytWord = DecodeBase64(objMatch.Groups(3).Value)
                    Else
                        bytWord = DecodeQuotedPrintable(objMatch.Groups(3).Value.Replace("_", " "))
                    End If
                    Dim sbdWord As New StringBuilder
                    For Each chrNext As Char In GetCharsetEncoding(strCharset).GetString(bytWord)
                        sbdWord.Append(If(Char.IsControl(chrNext), " "c, chrNext))
                    Next
                    Return sbdWord.ToString
                Catch
                    Return objMatch.Value
                End Try
            End Function)
    End Function

#End Region

#Region " Transfer encodings "

    ''' <summary>
    ''' Bytes of a part body: base64 and quoted-printable are decoded; 7bit, 8bit, binary and
    ''' unknown encodings take the text one byte per character (utf-8 when a character is above 255).
    ''' </summary>
    Private Shared Function DecodeTransfer(strText As String, strEncoding As String) As Byte()
        Select Case strEncoding
            Case "base64"
                Return DecodeBase64(strText)
            Case "quoted-printable"
                Return DecodeQuotedPrintable(strText)
            Case Else
                Dim objBytes As New MemoryStream
                For Each chrNext As Char In strText
                    If AscW(chrNext) > 255 Then Return Encoding.UTF8.GetBytes(strText)
                    objBytes.WriteByte(CByte(AscW(chrNext)))
                Next
                Return objBytes.ToArray
        End Select
    End Function

    ''' <summary>
    ''' Base64 that ignores line breaks and any other character outside the alphabet, and tolerates
    ''' missing padding.
    ''' </summary>
    Private Shared Function DecodeBase64(strText As String) As Byte()
        Dim sbdText As New StringBuilder(strText.Length)
        For Each chrNext As Char In strText
            If (chrNext >= "A"c AndAlso chrNext <= "Z"c) OrElse (chrNext >= "a"c AndAlso chrNext <= "z"c) OrElse
               (chrNext >= "0"c AndAlso chrNext <= "9"c) OrElse chrNext = "+"c OrElse chrNext = "/"c Then
                sbdText.Append(chrNext)
            End If
        Next
        Select Case sbdText.Length Mod 4
            Case 1 : sbdText.Length -= 1
            Case 2 : sbdText.Append("==")
            Case 3 : sbdText.Append("=")
        End Select
        Return Convert.FromBase64String(sbdText.ToString)
    End Function

    ''' <summary>
    ''' RFC 2045 quoted-printable: "=XX" is a byte, "=" at a line end is a soft break, and white
    ''' space at a line end is dropped. Other characters are bytes as they stand.
    ''' </summary>
    Private Shared Function DecodeQuotedPrintable(strText As String) As Byte()
        Dim objBytes As New MemoryStream
        Dim strLines() As String = strText.Split(New String() {vbCrLf}, StringSplitOptions.None)
        For intLine As Integer = 0 To strLines.Length - 1
            Dim strLine As String = strLines(intLine).TrimEnd(" "c, ControlChars.Tab)
            Dim blnSoftBreak As Boolean = strLine.EndsWith("=")
            If blnSoftBreak Then strLine = strLine.Substring(0, strLine.Length - 1)

            Dim intIndex As Integer = 0
            While intIndex < strLine.Length
                If strLine(intIndex) = "="c AndAlso IsHexPair(strLine, intIndex + 1) Then
                    objBytes.WriteByte(Convert.ToByte(strLine.Substring(intIndex + 1, 2), 16))
                    intIndex += 3
                Else
                    WriteCharBytes(objBytes, strLine(intIndex))
                    intIndex += 1
                End If
            End While

            If Not blnSoftBreak AndAlso intLine < strLines.Length - 1 Then
                objBytes.WriteByte(13)
                objBytes.WriteByte(10)
            End If
        Next
        Return objBytes.ToArray
    End Function

    Private Shared Function IsHexPair(strText As String, intIndex As Integer) As Boolean
        Return intIndex + 1 < strText.Length AndAlso Uri.IsHexDigit(strText(intIndex)) AndAlso Uri.IsHexDigit(strText(intIndex + 1))
    End Function

    Private Shared Sub WriteCharBytes(objBytes As MemoryStream, chrNext As Char)
        If AscW(chrNext) <= 255 Then
            objBytes.WriteByte(CByte(AscW(chrNext)))
        Else
            Dim bytChar() As Byte = Encoding.UTF8.GetBytes(chrNext.ToString)
            objBytes.Write(bytChar, 0, bytChar.Length)
        End If
    End Sub

    ''' <summary>
    ''' The encoding named by a charset, or iso-8859-1 (one character per byte) when it is empty,
    ''' unknown or us-ascii (so stray 8-bit bytes survive).
    ''' </summary>
    Private Shared Function GetCharsetEncoding(strCharset As String) As Encoding
        If Not String.IsNullOrEmpty(strCharset) AndAlso Not strCharset.Trim.Equals("us-ascii", StringComparison.OrdinalIgnoreCase) Then
            Try
                Return Encoding.GetEncoding(strCharset.Trim)
            Catch
            End Try
        End If
        Return Encoding.GetEncoding(28591)
    End Function

#End Region

End Class
