''' <summary>
''' One message address in its two forms. The radio form is what B2 and MIME headers carry: a
''' callsign or tactical address in upper case ("AB1CD", "EOC-1"), or "SMTP:" and an Internet
''' address ("SMTP:bob@example.com"). The Internet form is the address without the prefix, or
''' callsign@winlink.org for a callsign. An Internet address at that domain is taken as the
''' callsign itself, with or without the prefix. Setting RadioAddress parses the new value again.
''' </summary>
Public Class LocalAddress

    Private Const strCallsignDomain As String = "@winlink.org"
    Private Const strSMTPprefix As String = "SMTP:"

    Private strRadioAddress As String = ""
    Private strInternetAddress As String = ""
    Private blnIsCallsign As Boolean = False

    Public Sub New(strAddress As String)
        RadioAddress = strAddress
    End Sub

    ''' <summary>
    ''' The radio form. Empty input gives an empty address that is neither a callsign nor an
    ''' Internet address.
    ''' </summary>
    Public Property RadioAddress As String
        Get
            Return strRadioAddress
        End Get
        Set(value As String)
            Dim strAddress As String = If(value, "").Trim
            Dim blnPrefix As Boolean = strAddress.StartsWith(strSMTPprefix, StringComparison.OrdinalIgnoreCase)
            If blnPrefix Then strAddress = strAddress.Substring(strSMTPprefix.Length).Trim

            If strAddress.EndsWith(strCallsignDomain, StringComparison.OrdinalIgnoreCase) AndAlso strAddress.Length > strCallsignDomain.Length Then
                strAddress = strAddress.Substring(0, strAddress.Length - strCallsignDomain.Length)
                blnPrefix = False
            End If

            If strAddress = "" Then
                strRadioAddress = ""
                strInternetAddress = ""
                blnIsCallsign = False
            ElseIf blnPrefix OrElse strAddress.Contains("@") Then
                strRadioAddress = strSMTPprefix & strAddress
                strInternetAddress = strAddress
                blnIsCallsign = False
            Else
                strRadioAddress = strAddress.ToUpper
                strInternetAddress = strRadioAddress & strCallsignDomain
                blnIsCallsign = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Internet form, never with the "SMTP:" prefix.
    ''' </summary>
    Public ReadOnly Property SMTPAddress As String
        Get
            Return strInternetAddress
        End Get
    End Property

    ''' <summary>
    ''' True for a callsign or tactical address (anything reached by radio), False for an Internet
    ''' address or an empty one.
    ''' </summary>
    Public ReadOnly Property IsCallsign As Boolean
        Get
            Return blnIsCallsign
        End Get
    End Property

End Class
