''' <summary>
''' Fetches the solar flux index for Main's daily SFI update. The page comes over HTTP from the URL
''' in [Properties] "SFI URL"; the value is the first number after the word "flux" (as in "Solar
''' flux 142"), or the whole reply when it is only a number.
''' </summary>
Public Class SFIhelper

#Region "Declarations"

    Private Const strDefaultSFIsite As String = "http://127.0.0.1/sfi.txt"
    Private strSFIsite As String = ""
    Private strErrorMessage As String = ""
    ''' <summary>
    ''' The request in progress, kept so Close can abort it from another thread.
    ''' </summary>
    Private objRequest As Net.HttpWebRequest = Nothing

#End Region

    ''' <summary>
    ''' Returns the index as text, or "" with GetErrorMessage telling why. The reply is kept as
    ''' SFI.txt in strDataFolder, so the last page read can be looked at.
    ''' </summary>
    Public Function GetSFI(strDataFolder As String, intTimeoutSeconds As Integer) As String
        Dim strPage As String

        strErrorMessage = ""
        strSFIsite = objINIFile.GetString("Properties", "SFI URL", strDefaultSFIsite)
        Try
            objRequest = CType(Net.WebRequest.Create(strSFIsite), Net.HttpWebRequest)
            objRequest.Timeout = intTimeoutSeconds * 1000
            objRequest.ReadWriteTimeout = intTimeoutSeconds * 1000
            Using objResponse As Net.WebResponse = objRequest.GetResponse()
                Using objReader As New StreamReader(objResponse.GetResponseStream())
                    strPage = objReader.ReadToEnd()
                End Using
            End Using
            File.WriteAllText(strDataFolder & "SFI.txt", strPage)
        Catch ex As Exception
            strErrorMessage = "Unable to read " & strSFIsite & ": " & ex.Message
            Return ""
        Finally
            objRequest = Nothing
        End Try

        Dim objMatch As RegularExpressions.Match = RegularExpressions.Regex.Match(strPage, "flux\D{0,20}?(\d{1,3})\b", RegularExpressions.RegexOptions.IgnoreCase)
        If Not objMatch.Success Then objMatch = RegularExpressions.Regex.Match(strPage, "^\s*(\d{1,3})\s*$")
        If Not objMatch.Success Then
            strErrorMessage = "No solar flux value in the reply from " & strSFIsite
            Return ""
        End If
        Return objMatch.Groups(1).Value
    End Function

    Public Function GetSFIsite() As String
        Return strSFIsite
    End Function

    Public Function GetErrorMessage() As String
        Return strErrorMessage
    End Function

    ''' <summary>
    ''' Aborts a request still in progress; GetSFI then returns "".
    ''' </summary>
    Public Sub Close()
        Try
            Dim objPending As Net.HttpWebRequest = objRequest
            If objPending IsNot Nothing Then objPending.Abort()
        Catch
        End Try
    End Sub

End Class
