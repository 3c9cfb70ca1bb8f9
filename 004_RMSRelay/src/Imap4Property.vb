''' <summary>
''' Per-user settings keyed by user, property name and item. Reads, lists and deletes go to
''' objSQLdatabase, while Save writes through objLocalDatabase. Delete also pushes an empty value
''' through objPostOfficeSync.
''' </summary>
Public Class Imap4Property

    'Loads a property
    Public Shared Function Load(ByVal strPropertyName As String, ByVal strUser As String, ByVal strItem As String, Optional ByVal strDefault As String = "") As String
        ' strDefault is passed through to the read unchanged, so "" is returned when the caller
        ' gives no default.
        Return objSQLdatabase.ImapPropertyRead(ImapFixUsername(strUser), strPropertyName, strItem, strDefault)
    End Function

    'Save a property
    Public Shared Sub Save(ByVal strPropertyName As String, ByVal strUser As String, ByVal strItem As String, ByVal strValue As String)
        objLocalDatabase.ImapPropertyWrite(ImapFixUsername(strUser), strPropertyName, strItem, strValue)
    End Sub

    'Delete a property
    Public Shared Sub Delete(ByVal strPropertyName As String, ByVal strUser As String, ByVal strItem As String)
        objSQLdatabase.ImapPropertyDelete(ImapFixUsername(strUser), strPropertyName, strItem)
        ' After the SQL delete, the same property is written as "" through objPostOfficeSync.
        objPostOfficeSync.ImapPropertyWrite(strPropertyName, ImapFixUsername(strUser), strItem, "")
    End Sub

    'Gets a list of items for a user
    Public Shared Function GetUserItems(ByVal strPropertyName As String, ByVal strUser As String) As List(Of String)
        Dim dic As Dictionary(Of String, String) = objSQLdatabase.ImapPropertyGetUserItems(ImapFixUsername(strUser), strPropertyName)
        Dim objList As New List(Of String)
        ' Only the item names are kept, in the dictionary's enumeration order, and the values are
        ' dropped.
        For Each kvp As KeyValuePair(Of String, String) In dic
            objList.Add(kvp.Key)
        Next
        Return objList
    End Function


    'Get a dictionary of all items and values for the specified user and property
    Public Shared Function GetUserItemsAndValues(ByVal strPropertyName As String, ByVal strUser As String) As Dictionary(Of String, String)
        Return objSQLdatabase.ImapPropertyGetUserItems(ImapFixUsername(strUser), strPropertyName)
    End Function

End Class
