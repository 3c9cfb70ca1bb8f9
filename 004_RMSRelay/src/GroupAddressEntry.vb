''' <summary>
'''   Entry for dynamically expanded group address messages from RMS Relay nodes.
''' </summary>
Public Class GroupAddressEntry

    Public strCallsign As String = ""                       ' RMS Relay callsign

    ''' <summary>
    ''' Created together with the entry, so callers can add addresses to a new entry without a
    ''' Nothing check.
    ''' </summary>
    Public lstAddress As New List(Of String)

    ''' <summary>
    ''' Starts empty rather than Nothing, like the other string fields here.
    ''' </summary>
    Public strSubjectFilter As String = ""

    Public strEnteredBy As String = ""                     ' contains EMAIL|<<email address>> if the originating user was local

    Public strAddressList As String = ""                    ' addressee to be used by the originating client

End Class
