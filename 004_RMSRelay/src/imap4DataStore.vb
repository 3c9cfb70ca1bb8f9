' Saves and restores IMAP4 mailbox settings and message lists as binary records on a
' caller-supplied stream. Each Save writes the shared Version number first, and each Load throws
' StreamError when the first Int32 differs from it. Save and Load in each class must keep the same
' field order and types, since Load reads fields back purely by position. Both Load methods write
' into the object passed to the constructor rather than returning new ones.
Imports CleverComponents.InetSuite

Public Class Imap4MailBoxStore

    Public Const LoadError As String = "Cannot load mailbox settings"


    ''' <summary>
    ''' Shared, so changing it changes the version written and required by every instance.
    ''' </summary>
    Public Shared Version As Integer = 4

    Private _MailBox As Imap4MailBoxItem
    Public Property MailBox() As Imap4MailBoxItem
        Get
            Return _MailBox
        End Get
        Set(ByVal value As Imap4MailBoxItem)
            _MailBox = value
        End Set
    End Property

    Public Sub New(ByVal mailBox__1 As Imap4MailBoxItem)
        MailBox = mailBox__1
    End Sub

    Public Overridable Sub Load(ByVal stream As System.IO.Stream)
        Dim reader As Global.CleverComponents.InetSuite.NonClosingBinaryReader = New Global.CleverComponents.InetSuite.NonClosingBinaryReader(stream)
        ' The version must be checked before any other read, because every later field is read
        ' only by its position in the stream.
        If reader.ReadInt32 <> Version Then Throw New StreamError(LoadError)
        MailBox.IsSubscribed = reader.ReadBool
        MailBox.UIDNext = reader.ReadInt32
        MailBox.UIDValidity = reader.ReadString
        Dim dataLength As Integer = reader.ReadInt32
        ' A positive stored value becomes Data, while zero or a negative value becomes Nothing,
        ' which pairs with Save writing 0 for Nothing.
        If dataLength > 0 Then
            MailBox.Data = dataLength
        Else
            MailBox.Data = Nothing
        End If

    End Sub

    Public Overridable Sub Save(ByVal stream As System.IO.Stream)
        Dim writer As Global.CleverComponents.InetSuite.NonClosingBinaryWriter = New Global.CleverComponents.InetSuite.NonClosingBinaryWriter(stream)
        writer.Write(Version)
        writer.Write(MailBox.IsSubscribed)
        writer.Write(MailBox.UIDNext)
        writer.Write(MailBox.UIDValidity)
        If Not (MailBox.Data Is Nothing) Then
            ' Data is written as a plain Int32, so a Data value that cannot be converted to
            ' Integer makes this cast fail.
            writer.Write(CType(MailBox.Data, Integer))
        Else
            writer.Write(0)
        End If

    End Sub
End Class

Public Class Imap4MessageStore

    Public Const LoadError As String = "Cannot load messages"


    Public Shared Version As Integer = 4

    Private _Messages As Imap4MessageList
    Public Property Messages() As Imap4MessageList
        Get
            Return _Messages
        End Get
        Set(ByVal value As Imap4MessageList)
            _Messages = value
        End Set
    End Property

    Public Sub New(ByVal messages__1 As Imap4MessageList)
        MyBase.New()
        Messages = messages__1
    End Sub

    Public Overridable Sub Load(ByVal stream As System.IO.Stream)
        Dim reader As Global.CleverComponents.InetSuite.NonClosingBinaryReader = New Global.CleverComponents.InetSuite.NonClosingBinaryReader(stream)
        If reader.ReadInt32 <> Version Then Throw New StreamError(LoadError)
        ' Stored messages replace the current list rather than being appended to it.
        Messages.Clear()
        Dim i As Integer = 0
        ' The count is stored one-based and turned into a last index here, so a stored 0 gives -1
        ' and the loop never runs.
        Dim count As Integer = (reader.ReadInt32 - 1)
        Do While (i <= count)
            Dim item As Imap4MessageItem = New Imap4MessageItem
            ' The item joins the list before its fields are read, so a read that throws partway
            ' leaves a partly filled item in Messages.
            Messages.Add(item)
            item.Name = reader.ReadString
            item.UID = reader.ReadInt32
            item.Flags = CType(reader.ReadInt32, MailMessageFlags)
            ' Only the tick count is stored, so a restored Date has DateTimeKind.Unspecified
            ' whatever its Kind was when saved.
            item.Date = New DateTime(reader.ReadInt64)
            i = (i + 1)
        Loop

    End Sub

    Public Overridable Sub Save(ByVal stream As System.IO.Stream)
        Dim writer2 As Global.CleverComponents.InetSuite.NonClosingBinaryWriter = New Global.CleverComponents.InetSuite.NonClosingBinaryWriter(stream)
        writer2.Write(Version)
        writer2.Write(Messages.Count)
        For Each item As Imap4MessageItem In Messages
            writer2.Write(item.Name)
            writer2.Write(item.UID)
            writer2.Write(CType(item.Flags, Integer))
            writer2.Write(item.Date.Ticks)
        Next

    End Sub
End Class
