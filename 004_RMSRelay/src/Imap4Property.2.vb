''' <summary>
''' Reads and writes per-user IMAP property strings, each keyed by property name, user and item, and
''' passes every user name through ImapFixUsername first. Load and the item listings read through
''' objSQLdatabase, while Save and Delete write through objLocalDatabase. Delete stores an empty
''' string instead of removing the entry. GetUserItems returns only the keys of the dictionary that
''' GetUserItemsAndValues returns whole.
''' </summary>
Public Class Imap4Property
    ''This class is used to persist IMAP4 related properties to a database.
    Public Shared Function Load(strPropertyName As String, strUser As String, strItem As String, Optional strDefault As String = "") As String

        Return objSQLdatabase.ImapPropertyRead(ImapFixUsername(strUser), strPropertyName, strItem, strDefault)
    End Function

    Public Shared Sub Save(strPropertyName As String, strUser As String, strItem As String, strValue As String)

        objLocalDatabase.ImapPropertyWrite(ImapFixUsername(strUser), strPropertyName, strItem, strValue)

    End Sub

    Public Shared Sub Delete(strPropertyName As String, strUser As String, strItem As String)

        objLocalDatabase.ImapPropertyWrite(ImapFixUsername(strUser), strPropertyName, strItem, "")

    End Sub

    Public Shared Function GetUserItems(strPropertyName As String, strUser As String) As List(Of String)

        Dim UserItemsList As Dictionary(Of String, String) = objSQLdatabase.ImapPropertyGetUserItems(ImapFixUsername(strUser), strPropertyName)
        Dim objValues As New List(Of String)

        For Each kvp As KeyValuePair(Of String, String) In UserItemsList
            objValues.Add(kvp.Key)
        Next

        Return objValues

    End Function

    Public Shared Function GetUserItemsAndValues(strPropertyName As String, strUser As String) As Dictionary(Of String, String)

        Return objSQLdatabase.ImapPropertyGetUserItems(ImapFixUsername(strUser), strPropertyName)

    End Function

End Class
