''' <summary>
''' Builds an RFC 5322 / MIME (RFC 2045, 2046) message from Header, the body and Attachments.
''' Header is the caller's field lines ("Date: ...", "From: ...", "To: a," CRLF " b", ...), each
''' ending in CRLF; its own MIME-Version and Content-* lines are dropped, because the encoder writes
''' those. A value with non-ASCII characters becomes RFC 2047 encoded words. The body is always
''' quoted-printable text in iso-8859-1, or utf-8 when it holds characters above 255, so it decodes
''' back to the same string. Without attachments the message is a single text/plain part; with
''' them it is multipart/mixed with each file in base64.
''' </summary>
Public Class MimeEncoder

    ''' <summary>
    ''' Written as the Message-ID field only when Header has none.
    ''' </summary>
    Public MessageId As String = ""
    Public Header As String = ""
    Public Attachments As New List(Of Globals.Attachment)

    Private strBody As String = ""
    Private strMime As String = ""

    ''' <summary>
    ''' The message built by the last successful EncodeMime.
    ''' </summary>
    Public ReadOnly Property Mime As String
        Get
            Return strMime
        End Get
    End Property

    Public Sub AddMessageBody(strText As String)
        strBody = If(strText, "")
    End Sub

    ''' <summary>
    ''' Builds Mime. Returns False, leaving Mime as it was, when Header holds a line that is not a
    ''' field or a folded continuation (a stray line break would make it end the header early), or
    ''' after logging an exception.
    ''' </summary>
    Public Function EncodeMime() As Boolean
        Try
            Dim sbdMime As New StringBuilder
            If Not AppendHeader(sbdMime) Then
                Exception("[MimeEncoder.EncodeMime] Header holds a line that is not a header field: " & MessageId, False)
                Return False
            End If
            sbdMime.Append("MIME-Version: 1.0" & vbCrLf)

            Dim strCharset As String = "iso-8859-1"
            Dim bytText() As Byte = GetTextBytes(strBody, strCharset)
            Dim strText As String = EncodeQuotedPrintable(bytText)
            Dim strTextHeaders As String = "Content-Type: text/plain; charset=""" & strCharset & """" & vbCrLf &
                                           "Content-Transfer-Encoding: quoted-printable" & vbCrLf

            If Attachments Is Nothing OrElse Attachments.Count = 0 Then
                sbdMime.Append(strTextHeaders & vbCrLf)
                sbdMime.Append(strText)
                ' A soft line break ends the message with CRLF without adding one to the body.
                If strText <> "" AndAlso Not strText.EndsWith(vbCrLf) Then sbdMime.Append("=" & vbCrLf)
            Else
                ' "=_" cannot occur in quoted-printable or base64 text, so the boundary cannot
                ' appear inside a part.
                Dim strBoundary As String = "=_" & Guid.NewGuid.ToString("N")
                sbdMime.Append("Content-Type: multipart/mixed; boundary=""" & strBoundary & """" & vbCrLf & vbCrLf)
                sbdMime.Append("This is a multi-part message in MIME format." & vbCrLf)
                sbdMime.Append("--" & strBoundary & vbCrLf)
                sbdMime.Append(strTextHeaders & vbCrLf)
                sbdMime.Append(strText & vbCrLf)
                For Each objAttachment As Globals.Attachment In Attachments
                    Dim strName As String = If(objAttachment.FileName, "")
                    If strName = "" Then strName = "attachment"
                    Dim bytImage() As Byte = If(objAttachment.Image, New Byte() {})
                    sbdMime.Append("--" & strBoundary & vbCrLf)
                    sbdMime.Append("Content-Type: application/octet-stream; " & FileNameParameter("name", strName) & vbCrLf)
                    sbdMime.Append("Content-Transfer-Encoding: base64" & vbCrLf)
                    sbdMime.Append("Content-Disposition: attachment; " & FileNameParameter("filename", strName) & vbCrLf & vbCrLf)
                    sbdMime.Append(Convert.ToBase64String(bytImage, Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
                Next
                sbdMime.Append("--" & strBoundary & "--" & vbCrLf)
            End If

            strMime = sbdMime.ToString
            Return True
        Catch ex As Exception
            Exception("[MimeEncoder.EncodeMime] " & ex.Message, False)
            Return False
        End Try
    End Function

    Public Sub Close()
        If Attachments IsNot Nothing Then Attachments.Clear()
        Attachments = Nothing
        strBody = ""
        strMime = ""
        Header = ""
    End Sub

#Region " Header "

    ''' <summary>
    ''' Copies the caller's header fields, without MIME-Version and Content-* fields and their
    ''' continuation lines, and adds Message-ID when missing. Returns False for a line that is
    ''' neither "Name: value" nor a continuation starting with a space or tab.
    ''' </summary>
    Private Function AppendHeader(sbdMime As StringBuilder) As Boolean
        Dim strLines() As String = If(Header, "").Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim blnInField As Boolean = False
        Dim blnSkipField As Boolean = False
        Dim blnHaveMessageId As Boolean = False

        For intLine As Integer = 0 To strLines.Length - 1
            Dim strLine As String = strLines(intLine)
            If strLine = "" Then
                ' Only the empty piece after the final CRLF is allowed.
                If intLine = strLines.Length - 1 Then Exit For
                Return False
            End If
            If strLine.IndexOf(ControlChars.Cr) >= 0 OrElse strLine.IndexOf(ControlChars.Lf) >= 0 Then Return False

            If strLine.StartsWith(" ") OrElse strLine.StartsWith(vbTab) Then
                If Not blnInField Then Return False
                If blnSkipField Then
                    ' Dropped with its field.
                ElseIf IsAscii(strLine) Then
                    sbdMime.Append(strLine & vbCrLf)
                Else
                    sbdMime.Append(" " & EncodeHeaderText(strLine.Trim) & vbCrLf)
                End If
            Else
                Dim intColon As Integer = strLine.IndexOf(":"c)
                If intColon <= 0 Then Return False
                Dim strName As String = strLine.Substring(0, intColon)
                For Each chrNext As Char In strName
                    If AscW(chrNext) < 33 OrElse AscW(chrNext) > 126 Then Return False
                Next
                blnInField = True
                blnSkipField = strName.Equals("MIME-Version", StringComparison.OrdinalIgnoreCase) OrElse
                               strName.StartsWith("Content-", StringComparison.OrdinalIgnoreCase)
                If strName.Equals("Message-ID", StringComparison.OrdinalIgnoreCase) Then blnHaveMessageId = True
                If Not blnSkipField Then
                    Dim strValue As String = strLine.Substring(intColon + 1)
                    If IsAscii(strValue) Then
                        sbdMime.Append(strLine & vbCrLf)
                    Else
                        sbdMime.Append(strName & ": " & EncodeHeaderText(strValue.Trim) & vbCrLf)
                    End If
                End If
            End If
        Next

        If Not blnHaveMessageId AndAlso Not String.IsNullOrEmpty(MessageId) Then
            sbdMime.Append("Message-ID: " & MessageId & vbCrLf)
        End If
        Return True
    End Function

    ''' <summary>
    ''' ASCII text is returned as is. Other text becomes base64 encoded words of at most 75
    ''' characters, one per folded line (a decoder drops the fold between two words). A trailing comma (the end of a folded address) stays
    ''' outside the words, so folded address lists keep their separators.
    ''' </summary>
    Private Shared Function EncodeHeaderText(strText As String) As String
        If IsAscii(strText) Then Return strText
        Dim strComma As String = ""
        If strText.EndsWith(",") Then
            strComma = ","
            strText = strText.Substring(0, strText.Length - 1)
        End If

        Dim strCharset As String = "iso-8859-1"
        GetTextBytes(strText, strCharset)
        Dim objEncoding As Encoding = Encoding.GetEncoding(strCharset)

        Dim lstWords As New List(Of String)
        Dim intStart As Integer = 0
        While intStart < strText.Length
            Dim intLength As Integer = 0
            ' 39 bytes give 52 base64 characters, which with the 17 around them stay within 75.
            While intStart + intLength < strText.Length
                Dim intNext As Integer = intLength + 1
                If Char.IsHighSurrogate(strText(intStart + intLength)) AndAlso intStart + intNext < strText.Length Then intNext += 1
                If objEncoding.GetByteCount(strText.Substring(intStart, intNext)) > 39 AndAlso intLength > 0 Then Exit While
                intLength = intNext
            End While
            Dim bytWord() As Byte = objEncoding.GetBytes(strText.Substring(intStart, intLength))
            lstWords.Add("=?" & strCharset & "?B?" & Convert.ToBase64String(bytWord) & "?=")
            intStart += intLength
        End While
        Return String.Join(vbCrLf & " ", lstWords) & strComma
    End Function

    Private Shared Function IsAscii(strText As String) As Boolean
        For Each chrNext As Char In strText
            If AscW(chrNext) > 126 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' name="file.txt" for an ASCII name (quotes and backslashes escaped), or the RFC 2231 form
    ''' name*=utf-8''%XX... for any other.
    ''' </summary>
    Private Shared Function FileNameParameter(strParameter As String, strName As String) As String
        Dim blnPlain As Boolean = True
        For Each chrNext As Char In strName
            If AscW(chrNext) < 32 OrElse AscW(chrNext) > 126 Then blnPlain = False
        Next
        If blnPlain Then
            Return strParameter & "=""" & strName.Replace("\", "\\").Replace("""", "\""") & """"
        End If

        Dim sbdValue As New StringBuilder
        For Each bytNext As Byte In Encoding.UTF8.GetBytes(strName)
            If (bytNext >= 48 AndAlso bytNext <= 57) OrElse (bytNext >= 65 AndAlso bytNext <= 90) OrElse
               (bytNext >= 97 AndAlso bytNext <= 122) OrElse bytNext = 45 OrElse bytNext = 46 OrElse bytNext = 95 Then
                sbdValue.Append(ChrW(bytNext))
            Else
                sbdValue.Append("%" & bytNext.ToString("X2"))
            End If
        Next
        Return strParameter & "*=utf-8''" & sbdValue.ToString
    End Function

#End Region

#Region " Body "

    ''' <summary>
    ''' One byte per character when every character fits (iso-8859-1), otherwise utf-8. The
    ''' charset chosen is returned in strCharset.
    ''' </summary>
    Private Shared Function GetTextBytes(strText As String, ByRef strCharset As String) As Byte()
        For Each chrNext As Char In strText
            If AscW(chrNext) > 255 Then
                strCharset = "utf-8"
                Return Encoding.UTF8.GetBytes(strText)
            End If
        Next
        strCharset = "iso-8859-1"
        Return Encoding.GetEncoding(28591).GetBytes(strText)
    End Function

    ''' <summary>
    ''' RFC 2045 quoted-printable. A CR LF pair stays a line break; a lone CR or LF, "=", bytes
    ''' outside 33 to 126 and a space or tab before a line end are written as =XX. Lines longer
    ''' than 76 characters get soft breaks ("=" CRLF).
    ''' </summary>
    Private Shared Function EncodeQuotedPrintable(bytData() As Byte) As String
        Dim sbdText As New StringBuilder
        Dim intLineLength As Integer = 0
        Dim intIndex As Integer = 0
        While intIndex < bytData.Length
            Dim bytNext As Byte = bytData(intIndex)
            If bytNext = 13 AndAlso intIndex + 1 < bytData.Length AndAlso bytData(intIndex + 1) = 10 Then
                sbdText.Append(vbCrLf)
                intLineLength = 0
                intIndex += 2
                Continue While
            End If

            Dim blnLineEnd As Boolean = intIndex + 1 = bytData.Length OrElse
                (bytData(intIndex + 1) = 13 AndAlso intIndex + 2 < bytData.Length AndAlso bytData(intIndex + 2) = 10)
            Dim strToken As String
            If (bytNext >= 33 AndAlso bytNext <= 126 AndAlso bytNext <> 61) OrElse ((bytNext = 32 OrElse bytNext = 9) AndAlso Not blnLineEnd) Then
                strToken = ChrW(bytNext)
            Else
                strToken = "=" & bytNext.ToString("X2")
            End If
            If intLineLength + strToken.Length > 75 Then
                sbdText.Append("=" & vbCrLf)
                intLineLength = 0
            End If
            sbdText.Append(strToken)
            intLineLength += strToken.Length
            intIndex += 1
        End While
        Return sbdText.ToString
    End Function

#End Region

End Class
