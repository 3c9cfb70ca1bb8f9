Option Compare Text

''' <summary>
''' Holds only shared members. The private constructor stops instances from being created.
''' </summary>
Public NotInheritable Class MailAccessControl
    Private Shared ReadOnly BlockedAddresses As New List(Of String)
    Private Shared _lastBlockedAddressesUpdate As DateTime = DateTime.Now.AddDays(-1)

    Private Sub New()

    End Sub

    ''' <summary>
    ''' The stored email account is checked first. The callsign rules apply only when no entry
    ''' exists or its password does not match. Under Option Compare Text the password comparison
    ''' ignores case.
    ''' </summary>
    Public Shared Function IsAccountAuthorized(ByVal account As String, ByVal password As String) As Boolean 'RMS Only
        Dim objEntry As EmailAuthorizedEntry

        'First, check for a legit email account
        objEntry = objLocalDatabase.EmailAuthorizedGet(ImapFixUsername(account))

        If Not objEntry Is Nothing Then
            If objEntry.Password = password Then Return True
        End If

        'Next, check for a callsign
        If enmOperatingMode = OperatingMode.PostOffice And Not blnPostOfficePasswords Then Return True
        If ValidatePassword(account, password) Then Return True

        Return False
    End Function

    Public Shared Function EmailPassword(ByVal strCallsign As String) As String 'RMS Only
        Dim objEntry As EmailAuthorizedEntry

        'Get the E-mail password if one has been setup
        objEntry = objLocalDatabase.EmailAuthorizedGet(ImapFixUsername(strCallsign))

        If Not objEntry Is Nothing Then Return objEntry.Password
        ' Returned when no email password has been set up for the callsign.
        Return "---"
    End Function

    Public Shared Function VerifyPassword(ByVal callsign As String, ByVal password As String) As Boolean 'PO only
        ' This function determines whether the specified callsign is authorized, with the specified password, to access this RMS's mail system
        ' If correct, the function returns True

        Return IsAccountAuthorized(callsign, password)
    End Function

    Public Shared Function IsValidSourceAddress(ByVal address As String) As Boolean 'PO only
        Return True
    End Function

    Public Shared Function IsSpecialAccessAllowed(ByVal callsign As String) As Boolean 'PO implementation
        Return False
    End Function

    Private Shared Function IsAddressBlocked(ByVal address As String) As Boolean
        Return False
    End Function

    Private Shared Function IsAddressAllowed(ByVal address As String) As Boolean
        Return True
    End Function

End Class
