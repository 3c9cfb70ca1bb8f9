Partial Public Module Globals

#Region " Message attachments "

    ''' <summary>
    ''' One file carried with a message: its name and its bytes. A Structure, because callers fill a
    ''' declared variable field by field without New.
    ''' </summary>
    Public Structure Attachment
        Public FileName As String
        Public Image As Byte()
    End Structure

#End Region

#Region " ;FW: list "

    ''' <summary>
    ''' One callsign of a ;FW: line. strStatus is empty for a usable callsign; otherwise it holds
    ''' the reason the entry was refused, in words that may be shown to the user.
    ''' </summary>
    Public Class FWentry
        Public strCallsign As String = ""
        Public strStatus As String = ""

        Public Sub New(strCallsignArg As String, strStatusArg As String)
            strCallsign = strCallsignArg
            strStatus = strStatusArg
        End Sub
    End Class

    ''' <summary>
    ''' The longest callsign or tactical address accepted in a ;FW: line, the same limit the login
    ''' prompt applies.
    ''' </summary>
    Private Const intMaxFWcallsignLength As Integer = 30

    ''' <summary>
    ''' Parses the first line of strLine, ";FW: CALL1 CALL2|response CALL3 ...", into one entry per
    ''' callsign, in line order. The "|response" that may follow a callsign (its secure-login answer)
    ''' is dropped here. Callsigns are upper-cased; one with characters other than letters, digits
    ''' and "-", or longer than 30, gets a status instead. A line without callsigns gives one entry
    ''' with an empty callsign and a status, so the first entry always exists.
    ''' Example: ";FW: ab1cd EF2GH|12345678 X*Y" gives AB1CD, EF2GH and an entry for X*Y with a status.
    ''' </summary>
    Public Function ProcessFWlist(strLine As String) As List(Of FWentry)
        Dim lstEntries As New List(Of FWentry)
        Try
            If strLine Is Nothing Then strLine = ""
            Dim intEnd As Integer = strLine.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
            If intEnd >= 0 Then strLine = strLine.Substring(0, intEnd)
            strLine = strLine.Trim
            If strLine.StartsWith(";FW:", StringComparison.OrdinalIgnoreCase) Then strLine = strLine.Substring(4)

            For Each strToken As String In strLine.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim strCallsign As String = strToken
                Dim intBar As Integer = strCallsign.IndexOf("|"c)
                If intBar >= 0 Then strCallsign = strCallsign.Substring(0, intBar)
                strCallsign = strCallsign.Trim.ToUpper

                If IsFWcallsign(strCallsign) Then
                    lstEntries.Add(New FWentry(strCallsign, ""))
                Else
                    Dim strShown As String = strCallsign
                    If strShown.Length > intMaxFWcallsignLength Then strShown = strShown.Substring(0, intMaxFWcallsignLength) & "..."
                    lstEntries.Add(New FWentry(strCallsign, "Invalid callsign in ;FW: list: " & strShown))
                End If
            Next
        Catch ex As Exception
            Exception("[ProcessFWlist] " & ex.Message, False)
        End Try

        If lstEntries.Count = 0 Then lstEntries.Add(New FWentry("", "No callsign in ;FW: list"))
        Return lstEntries
    End Function

    Private Function IsFWcallsign(strCallsign As String) As Boolean
        If strCallsign.Length = 0 OrElse strCallsign.Length > intMaxFWcallsignLength Then Return False
        For Each chrNext As Char In strCallsign
            If Not ((chrNext >= "A"c AndAlso chrNext <= "Z"c) OrElse (chrNext >= "0"c AndAlso chrNext <= "9"c) OrElse chrNext = "-"c) Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

End Module
