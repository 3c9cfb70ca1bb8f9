' Persists the IMAP message list of one user and mailbox as JSON, stored through Imap4Property
' under the property name MessageInfo with the mailbox as the item key. MessageStore.Load clears
' its Imap4MessageList and rebuilds it from the stored MessageItem entries. Save converts the list
' back and overwrites the stored JSON, and Delete blanks it. MessageInfo and MessageItem are the
' plain serialized shapes, with flags held as the integer value of MailMessageFlags.
Imports CleverComponents.InetSuite
Imports WinlinkInterop
Public Class MessageStore
    Public Sub New(messages__1 As Imap4MessageList, userName__2 As String, mailBox__3 As String)
        _Messages = messages__1
        ' The name is normalized here and again in each storage call, so the stored key is the
        ' same whichever form the caller passed.
        _UserName = ImapFixUsername(userName__2)
        _MailBox = mailBox__3
    End Sub
    Public Const PropertyName As String = "MessageInfo"

    Private _Messages As Imap4MessageList
    Public Property Messages() As Imap4MessageList
        Get
            Return _Messages
        End Get
        Set
            _Messages = Value
        End Set
    End Property
    Private _UserName As String
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set
            _UserName = Value
        End Set
    End Property

    Private _MailBox As String
    Public Property MailBox() As String
        Get
            Return _MailBox
        End Get
        Set
            _MailBox = Value
        End Set
    End Property
    Public Function Exists() As Boolean
        ' True only when the stored JSON is non-blank, so a store blanked by Delete counts as
        ' absent.
        Return Not String.IsNullOrWhiteSpace(Imap4Property.Load(PropertyName, ImapFixUsername(UserName), MailBox))
    End Function

    Public Overridable Sub Load()
        ' Cleared first so the list holds only what is stored; with no stored JSON it ends empty.
        Messages.Clear()
        Dim strJSON = Imap4Property.Load(PropertyName, ImapFixUsername(UserName), MailBox)

        If Not String.IsNullOrWhiteSpace(strJSON) Then

            Dim objMsgInfo = JsonSerializer(Of MessageInfo).DeSerialize(strJSON)

            For Each objMsg In objMsgInfo.Items
                Dim newItem = New Imap4MessageItem()
                newItem.Name = objMsg.Name
                newItem.UID = objMsg.UID
                ' The integer written by Save is cast back to MailMessageFlags; Folder is stored
                ' but not read back.
                newItem.Flags = CType(objMsg.Flags, MailMessageFlags)
                newItem.Date = objMsg.Date

                _Messages.Add(newItem)
            Next

        End If
    End Sub

    Public Overridable Sub Save()
        ' Count is never assigned here and keeps its default 0.
        Dim msgInfo = New MessageInfo()

        For Each msg As Imap4MessageItem In _Messages

            Dim newItem = New MessageItem()
            newItem.Name = msg.Name
            newItem.UID = msg.UID
            newItem.Flags = CType(msg.Flags, Integer)
            newItem.Date = msg.Date
            ' Every item is tagged with this store's mailbox, the same value used as the storage
            ' key.
            newItem.Folder = _MailBox
            msgInfo.Items.Add(newItem)
        Next

        Dim strJSON = JsonSerializer(Of MessageInfo).Serialize(msgInfo)
        Imap4Property.Save(PropertyName, ImapFixUsername(UserName), MailBox, strJSON)
    End Sub

    Public Overridable Sub Delete()
        Imap4Property.Delete(PropertyName, ImapFixUsername(UserName), MailBox)
    End Sub
End Class
Public Class MessageInfo

    Public Property Count() As Integer
        Get
            Return m_Count
        End Get
        Set
            m_Count = Value
        End Set
    End Property
    Private m_Count As Integer

    Public Property Items() As List(Of MessageItem)
        Get
            Return m_Items
        End Get
        Set
            m_Items = Value
        End Set
    End Property
    Private m_Items As List(Of MessageItem)

    Public Sub New()
        ' Items starts as an empty list, so Save can add to it without a null check.
        Items = New List(Of MessageItem)()
    End Sub
End Class

Public Class MessageItem
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set
            m_Name = Value
        End Set
    End Property
    Private m_Name As String
    Public Property UID() As Integer
        Get
            Return m_UID
        End Get
        Set
            m_UID = Value
        End Set
    End Property
    Private m_UID As Integer

    Public Property Flags() As Integer
        Get
            Return m_Flags
        End Get
        Set
            m_Flags = Value
        End Set
    End Property
    Private m_Flags As Integer

    Public Property [Date]() As Date
        Get
            Return m_Date
        End Get
        Set
            m_Date = Value
        End Set
    End Property
    Private m_Date As Date

    Public Property Folder() As String
        Get
            Return m_Folder
        End Get
        Set
            m_Folder = Value
        End Set
    End Property
    Private m_Folder As String
End Class
