''' <summary>
''' Plain holder whose properties wrap private fields with no checks. A new instance has a
''' Nothing ID, size 0, the default Date and MarkForDelete set to False. Setting MarkForDelete
''' only sets a flag, because this class deletes nothing itself.
''' </summary>
Public Class MessageDetail

    Private m_MessageId As String
    Public Property MessageId() As String
        Get
            Return m_MessageId
        End Get
        Set(ByVal value As String)
            m_MessageId = value
        End Set
    End Property

    Private m_MessageSize As Integer
    Public Property MessageSize() As Integer
        Get
            Return m_MessageSize
        End Get
        Set(ByVal value As Integer)
            m_MessageSize = value
        End Set
    End Property

    Private m_MessageDate As Date
    Public Property MessageDate() As Date
        Get
            Return m_MessageDate
        End Get
        Set(ByVal value As Date)
            m_MessageDate = value
        End Set
    End Property

    Private m_MarkForDelete As Boolean
    Public Property MarkForDelete() As Boolean
        Get
            Return m_MarkForDelete
        End Get
        Set(ByVal value As Boolean)
            m_MarkForDelete = value
        End Set
    End Property

End Class
