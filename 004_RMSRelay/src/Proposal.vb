Partial Public Module Globals

    ''' <summary>
    ''' One accepted line of a B2 proposal block, "FC EM MID 1500 900 0": propCode "FC", msgType
    ''' "EM", msgID, the uncompressed and the compressed size. Public fields, because the sessions
    ''' pass the sizes ByRef to Integer.TryParse.
    ''' </summary>
    Public Class Proposal
        Public propCode As String = ""
        Public msgType As String = ""
        Public msgID As String = ""
        Public uncompressedSize As Integer = 0
        Public compressedSize As Integer = 0
    End Class

End Module
