Option Compare Text

Imports System.IO

''' <summary>
''' Keeps the whole ini file in memory. Every write or delete changes the dictionaries under
''' objINIFileLock, and then Flush rewrites the entire file. Section and key lookups ignore case by
''' scanning linearly, while stored names keep their first-seen casing.
''' </summary>
Public Class INIFile
    '-----------------------------------------------------------------------------------------------------
    ' Custom .ini file class
    ' Provides autoupdating in read/write mode with individual record level locking
    '-----------------------------------------------------------------------------------------------------

    Private objINIFileLock As New Object 'Lock for file access synchronization

    Private strFilePath As String       ' Path to the .ini file
    ''' <summary>
    ''' When True, FlushTry reports success without touching the disk, so changes live only in
    ''' memory.
    ''' </summary>
    Private blnReadOnly As Boolean = False     ' True if this instance is read-only and does not write back to the file
    ''' <summary>
    ''' Set for the duration of Load, so the WriteRecord calls made while parsing don't rewrite the
    ''' file once per line.
    ''' </summary>
    Private blnLoading As Boolean = False      ' True if the file is being loaded (suppress flushing)

    'Ini records in memory.  Dictionary of sections.  Each section has a dictionary of records
    Private dicSections As Dictionary(Of String, Dictionary(Of String, String))

    '-----------------------------------------------------------------------------------------------------
    ' Constructor
    '-----------------------------------------------------------------------------------------------------
    Public Sub New(Optional ByVal strFileName As String = "", Optional ByVal blnLoadFile As Boolean = True, Optional ByVal blnRead As Boolean = False)

        Me.blnReadOnly = blnRead

        'Determine execution directory
        If Application.StartupPath.IndexOf("Source") = -1 Then
            strExecutionDirectory = Application.StartupPath & "\"
        Else
            strExecutionDirectory = IO.Path.Combine(IO.Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "RMS\RMS Relay\") 'Source code location
        End If

        'Determine Ini file path
        If strFileName IsNot Nothing AndAlso strFileName <> "" Then
            ' A leading backslash or a drive form such as "D:\x.ini" is used as given; any other
            ' name is placed under strExecutionDirectory.
            If strFileName.StartsWith("\") Or strFileName.Contains(":\") Then
                strFilePath = strFileName
            Else
                strFilePath = strExecutionDirectory & strFileName
            End If
        Else
            ' This default ProductName.ini path is also the file that BackupIniFile copies.
            strFilePath = strExecutionDirectory & Application.ProductName & ".ini"
        End If

        dicSections = New Dictionary(Of String, Dictionary(Of String, String))

        'Load file
        If blnLoadFile Then Load(True)

    End Sub

    '-----------------------------------------------------------------------------------------------------
    ' Delete a section
    '-----------------------------------------------------------------------------------------------------
    Public Sub DeleteSection(ByVal strSection As String)
        Dim blnDeleted As Boolean = False
        SyncLock objINIFileLock
            ' FindSection returns the stored casing, which Remove needs because the dictionary is
            ' case-sensitive.
            strSection = FindSection(strSection)
            If Not strSection Is Nothing Then
                dicSections.Remove(strSection)
                blnDeleted = True
            End If
        End SyncLock

        ' Flush runs outside the lock and only when something was actually removed.
        If blnDeleted Then Flush()

    End Sub
    '-----------------------------------------------------------------------------------------------------
    ' Delete a key
    '-----------------------------------------------------------------------------------------------------
    Public Sub DeleteKey(ByVal strSection As String, ByVal strKey As String)
        Dim blnDeleted As Boolean = False

        SyncLock objINIFileLock
            strSection = FindSection(strSection)
            If Not strSection Is Nothing Then
                strKey = FindKey(strSection, strKey)
                If Not strKey Is Nothing Then
                    dicSections(strSection).Remove(strKey)
                    blnDeleted = True
                End If
            End If
        End SyncLock

        If blnDeleted Then Flush()
    End Sub
    '-----------------------------------------------------------------------------------------------------
    ' Load the file
    '-----------------------------------------------------------------------------------------------------
    Public Function Load(Optional blnLogErrors As Boolean = True) As Boolean
        Dim blnOK As Boolean = True

        SyncLock objINIFileLock

            blnLoading = True

            ' Memory is always rebuilt from scratch, and "Main" is present even when the file is
            ' missing or unreadable.
            dicSections.Clear()
            dicSections.Add("Main", New Dictionary(Of String, String))

            ' A missing file returns False and leaves only the empty "Main" section.
            If System.IO.File.Exists(strFilePath) Then
                Dim strLine As String
                Dim strLines() As String
                ' Keys that appear before any header are stored in a section named "", not in
                ' "Main".
                Dim strSection As String = ""
                Dim strErr As String = ""

                'Read all lines from file
                Dim intTries As Integer = 0
                ' The loop makes up to 6 attempts (intTries 0 to 5), sleeping 200 ms after each
                ' failure, so it waits at most about 1.2 s. Exit Do skips the sleep on success.
                Do
                    ' Cleared at the start of each attempt, so a later success wipes out earlier
                    ' errors, and only the last failure is logged.
                    strErr = ""

                    Try
                        ' Read all Lines into Array
                        strLines = System.IO.File.ReadAllLines(strFilePath)
                        Exit Do

                    Catch ex As Exception
                        strErr = Err.Description
                    End Try

                    System.Threading.Thread.Sleep(200)

                    intTries = intTries + 1
                Loop While intTries <= 5

                If strErr <> "" Then
                    blnOK = False
                    If blnLogErrors Then Exception("[INIFile.Load] " & strErr, False)

                Else

                    Try

                        For i As Integer = 0 To strLines.Length - 1
                            strLine = strLines(i).Trim

                            ' A header needs at least one character between the brackets. Every
                            ' bracket is removed, so "[a]b]" becomes section "ab".
                            If strLine.StartsWith("[") And strLine.EndsWith("]") And strLine.Length > 2 Then
                                strLine = strLine.Replace("[", "").Replace("]", "")

                                ' A repeated header reuses the existing section (matched
                                ' case-insensitively), so its keys merge into the first one.
                                If FindSection(strLine) Is Nothing Then
                                    dicSections.Add(strLine, New Dictionary(Of String, String))
                                End If

                                strSection = strLine

                            Else

                                ' The split happens at the first "=" only, so values may contain
                                ' "="; "Key = a=b" gives key "Key" and value "a=b". Lines with no
                                ' "=", such as blank lines, are skipped.
                                Dim strParts() As String = strLine.Split(New Char() {"="c}, 2)

                                If strParts.Length = 2 Then
                                    strParts(0) = strParts(0).Trim
                                    strParts(1) = strParts(1).Trim

                                    If strParts(0) <> "" Then
                                        ' A later duplicate key overwrites the earlier value. The
                                        ' nested SyncLock in WriteRecord is re-entrant, and its
                                        ' Flush exits at once because blnLoading is set.
                                        WriteRecord(strSection, strParts(0), strParts(1))
                                    End If
                                End If

                            End If

                        Next

                        blnOK = True

                    Catch ex As Exception
                        If blnLogErrors Then Exception("[INIFile.Load] " & Err.Description, False)
                        blnOK = False
                    End Try

                End If

            Else
                blnOK = False
            End If

            blnLoading = False

        End SyncLock

        Return blnOK

    End Function


    '-----------------------------------------------------------------------------------------------------
    ' Flush - writes the ini file
    '-----------------------------------------------------------------------------------------------------
    Public Sub Flush()

        ' Don't flush if we are loading the file
        If blnLoading Then Exit Sub

        ' The loop makes up to 9 attempts, one second apart, which is about 8 s in all. After the
        ' last failure it logs an error and gives up, leaving memory newer than the file.
        Dim intTries As Integer = 0
        Do
            If FlushTry() Then Exit Sub
            System.Threading.Thread.Sleep(1000)
            intTries += 1
        Loop While intTries <= 8

        Exception("[INIFile.Flush] Unable to write " & strFilePath, False)

    End Sub

    Public Function FlushTry() As Boolean
        Dim blnOK As Boolean = True

        If blnReadOnly Then Return blnOK

        Dim objOutput As New Text.StringBuilder

        SyncLock objINIFileLock

            'Build output string
            For Each strSection As String In dicSections.Keys
                ' The leading CRLF puts a blank line before every section header, including the
                ' first line of the file.
                objOutput.AppendLine(vbCrLf & "[" & strSection & "]")

                For Each strKey As String In dicSections(strSection).Keys
                    Dim strValue As String = dicSections(strSection)(strKey)
                    objOutput.AppendLine(strKey & "=" & strValue)
                Next
            Next


            'Save to file
            Try

                ' Write the file to disk.  First write out to temp file, then rename to preserve the existing file if this fails.
                Dim strTempFile As String = strFilePath & ".tmp"

                ' Encoding.UTF8 writes a byte-order mark, which ReadAllLines recognises on the
                ' next Load.
                System.IO.File.WriteAllText(strTempFile, objOutput.ToString, Text.Encoding.UTF8)

                ' Check if file already exists. If Yes, 'replace it,copy its contents to BackupFile.
                If System.IO.File.Exists(strFilePath) Then
                    ' File.Replace swaps the new file into place and moves the previous content to
                    ' a single ".bak", which is overwritten by each flush.
                    System.IO.File.Replace(strTempFile, strFilePath, strFilePath & ".bak")
                Else
                    ' File does not yet exist, just move the temp file to its final file name
                    System.IO.File.Move(strTempFile, strFilePath)
                End If

            Catch ex As Exception
                ' The exception is discarded, and a leftover ".tmp" file can remain; Flush decides
                ' whether to retry.
                blnOK = False
            End Try

        End SyncLock

        Return blnOK

    End Function

    '-----------------------------------------------------------------------------------------------------
    ' Check to see if a parameter exists, with and without value
    '-----------------------------------------------------------------------------------------------------
    Public Function ParameterExists(ByVal strSection As String, ByVal strKey As String) As Boolean
        Dim blnReturn As Boolean = False
        SyncLock objINIFileLock

            ' FindKey returns the stored key name, not the value, so the result is True for any
            ' present key, even one with an empty value.
            Dim strReturn As String = FindKey(strSection, strKey)

            If strReturn IsNot Nothing AndAlso strReturn <> "" Then
                blnReturn = True
            End If

        End SyncLock

        Return blnReturn

    End Function


    '-----------------------------------------------------------------------------------------------------
    ' Read values from a section / key
    '-----------------------------------------------------------------------------------------------------
    Public Function GetBoolean(strSection As String, ByVal strKey As String, blnDefault As Boolean) As Boolean
        Try
            ' GetRecord already substitutes the default for a missing or empty value. Text that
            ' CBool cannot convert, such as "yes", also returns blnDefault.
            Return CBool(GetRecord(strSection, strKey, blnDefault.ToString))
        Catch
            Return blnDefault
        End Try

    End Function

    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Try
            ' Text that cannot be converted, such as "abc", falls back to intDefault.
            Return CInt(GetRecord(strSection, strKey, intDefault.ToString))
        Catch
            Return intDefault
        End Try
    End Function

    Public Function GetDouble(ByVal strSection As String, ByVal strKey As String, ByVal dblDefault As Double) As Double
        Try
            Return ConvertStringToDouble(GetRecord(strSection, strKey, dblDefault.ToString), "ini.GetDouble")
        Catch
            Return dblDefault
        End Try
    End Function

    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        Return GetRecord(strSection, strKey, strDefault)

    End Function

    Public Function GetDateTime(ByVal strSection As String, ByVal strKey As String, Optional ByVal dttDefaultDate As Date = #1/1/1990#) As Date
        Dim strDate As String = GetRecord(strSection, strKey, "")

        ' Anything other than exactly 14 characters, including a missing key, returns the default
        ' without being parsed.
        If strDate.Length <> 14 Then
            Return dttDefaultDate
        End If

        Return ParseNetworkDate(strDate, dttDefaultDate, "Get .ini value: " & strSection & "/" & strKey)

    End Function

    'Gets a date from the .ini file that was saved using WriteIniDate
    Public Function GetIniDate(strSection As String, strItem As String) As Date
        ' Dots are turned back into colons before CDate. An empty or unparseable value returns
        ' DateTime.MinValue.
        Dim strDate As String = GetString(strSection, strItem, "").Replace(".", ":")
        If strDate = "" Then Return #1/1/0001#
        Try
            Return CDate(strDate)
        Catch
        End Try
        Return #1/1/0001#
    End Function

    '-----------------------------------------------------------------------------------------------------
    ' get a record, returning the default value if not found
    '-----------------------------------------------------------------------------------------------------
    Private Function GetRecord(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        ' Both a missing key and an empty stored value return strDefault. Returning inside
        ' SyncLock still releases the lock.
        SyncLock objINIFileLock

            strSection = FindSection(strSection)

            If strSection IsNot Nothing Then
                strKey = FindKey(strSection, strKey)
                If strKey IsNot Nothing Then
                    If dicSections(strSection)(strKey) IsNot Nothing Then
                        If dicSections(strSection)(strKey).Length > 0 Then
                            Return dicSections(strSection)(strKey)
                        End If
                    End If
                End If
            End If
        End SyncLock

        Return strDefault

    End Function

    '-----------------------------------------------------------------------------------------------------
    ' Write Section / Key
    '-----------------------------------------------------------------------------------------------------
    Public Sub WriteBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnValue As Boolean)
        WriteRecord(strSection, strKey, blnValue.ToString)
    End Sub

    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteRecord(strSection, strKey, intValue.ToString)
    End Sub

    Public Sub WriteDouble(ByVal strSection As String, ByVal strKey As String, ByVal dblValue As Double)
        WriteRecord(strSection, strKey, dblValue.ToString)
    End Sub

    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        ' Nothing is stored as "", which GetRecord later treats as absent and reads back as the
        ' caller's default.
        If strValue Is Nothing Then strValue = ""
        WriteRecord(strSection, strKey, strValue)
    End Sub

    Public Sub WriteDateTime(ByVal strSection As String, ByVal strKey As String, ByVal dttDate As Date)
        WriteRecord(strSection, strKey, FormatNetworkDate(dttDate))
    End Sub

    '-----------------------------------------------------------------------------------------------------
    ' Write a record
    '-----------------------------------------------------------------------------------------------------
    Private Sub WriteRecord(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        SyncLock objINIFileLock
            ' A new section or key keeps the caller's casing, while an existing one keeps its
            ' stored casing whatever case the caller used.
            Dim strIniSection As String = FindSection(strSection)
            If strIniSection Is Nothing Then
                strIniSection = strSection
                dicSections.Add(strIniSection, New Dictionary(Of String, String))
            End If

            Dim strIniKey As String = FindKey(strIniSection, strKey)
            If strIniKey Is Nothing Then
                strIniKey = strKey
                dicSections(strIniSection).Add(strIniKey, strValue)
            Else
                With dicSections(strIniSection)
                    .Remove(strIniKey)
                    .Add(strIniKey, strValue)
                End With
            End If

        End SyncLock

        ' Every single write rewrites the whole file, so a batch of N writes causes N full
        ' rewrites, unless the writes happen during Load.
        Flush()

    End Sub
    '-----------------------------------------------------------------------------------------------------
    ' Find a section, not case sensitive, null if not found
    '-----------------------------------------------------------------------------------------------------
    Private Function FindSection(ByVal strSection As String) As String
        Dim strIniSection As String = Nothing

        ' A Nothing section name throws here, because ToLower is called on it.
        strSection = strSection.ToLower

        For Each strHash As KeyValuePair(Of String, Dictionary(Of String, String)) In dicSections
            If strHash.Key.ToLower = strSection Then
                strIniSection = strHash.Key
                Exit For
            End If
        Next

        Return strIniSection

    End Function
    '-----------------------------------------------------------------------------------------------------
    ' Find a key in the specified section
    '-----------------------------------------------------------------------------------------------------
    Private Function FindKey(ByVal strSection As String, ByVal strKey As String) As String
        Dim strIniKey As String = Nothing

        strKey = strKey.ToLower

        ' The section is resolved again here, so callers may pass it in any case. The result is
        ' Nothing when either the section or the key is missing.
        strSection = FindSection(strSection)   ' Locate the section
        If strSection IsNot Nothing Then

            For Each strHash As KeyValuePair(Of String, String) In dicSections(strSection)
                If strHash.Key.ToLower = strKey Then
                    strIniKey = strHash.Key
                    Exit For
                End If
            Next

        End If

        Return strIniKey
    End Function

    ''' <summary>
    ''' MaxNumberOfIniBackups is an age in days, while MinNumberOfIniBackups is a count of files
    ''' that always survive the purge.
    ''' </summary>
    Const MaxNumberOfIniBackups As Integer = 14    'Purge ini backup files older than 14 days
    Const MinNumberOfIniBackups As Integer = 7     'Number of ini backups to save, even if they are older than MaxNumberOfIniBackups days
    ''' <summary>
    ''' Checks run at most once every 2 hours through dttLastIniBackup, which is not a member of
    ''' this class. Each check purges old copies and backs up only if the newest copy is at least 23
    ''' hours old; one 22 hours old is skipped, and two hours later, at 24 hours, a backup is made.
    ''' </summary>
    Public Sub CheckBackupIni()

        ' Do not backup the ini file if the last backup was less than 2 hours ago or we are loading the file
        If blnLoading OrElse (DateTime.UtcNow - dttLastIniBackup).TotalHours < 2 Then Exit Sub

        Dim blnBackupFile As Boolean = False
        SyncLock objINIFileLock

            ' Exiting here releases the lock without stamping dttLastIniBackup, so the next call
            ' checks again straight away.
            If strBaseCallsign = "" Then 'Unable to backup the .ini file until the basecall sign is known
                Exit Sub
            End If

            'Purge old ini file backups
            Dim dttLastIniBackupOnDisk As DateTime = PurgeIniBackups()

            ' If we haven't backed up in more than 23 hours, do a new backup
            If (DateTime.UtcNow - dttLastIniBackupOnDisk).TotalHours >= 23 Then
                blnBackupFile = True
            End If

            ' Stamped whether or not a backup follows or succeeds, which is what enforces the
            ' two-hour throttle.
            dttLastIniBackup = DateTime.UtcNow

        End SyncLock

        ' The file copy runs after the lock is released.
        If blnBackupFile Then BackupIniFile()

    End Sub

    Private Sub BackupIniFile()

        Dim strIniFolder As String = strExecutionDirectory & "iniBackup\"

        Try
            If Not Directory.Exists(strIniFolder) Then
                Directory.CreateDirectory(strIniFolder)
            End If

        Catch
            Exception("[BackupIniFile] Unable to create iniBackup folder. " & Err.Description, False)
            Exit Sub
        End Try

        Dim strBackUpTime As String = FormatNetTime()
        ' Always copies the default ProductName.ini in strExecutionDirectory, even when this
        ' instance was built on a different path.
        Dim strCurrIniFile As String = strExecutionDirectory & Application.ProductName & ".ini"
        ' GetIniDateTime later reads the 14 characters after the last "_" in the file name as this
        ' backup's timestamp.
        Dim strBakIniFile As String = strIniFolder & Application.ProductName & "_" & strBackUpTime & ".ini"

        Try
            FileCopy(strCurrIniFile, strBakIniFile)

        Catch ex As Exception
            Exception("[BackupIniFile] " & Err.Description, False)
        End Try

    End Sub

    Private Function PurgeIniBackups() As DateTime

        ' Returns the date of the most recent backup of the ini file

        Static intIniMaxDays As Integer = MaxNumberOfIniBackups
        Static intIniMinDays As Integer = MinNumberOfIniBackups

        ' Nothing here is DateTime.MinValue, so any parsed file date replaces it.
        Dim dttLastIniBackupOnDisk As DateTime = Nothing
        Dim dttPurgeDate As DateTime = DateTime.UtcNow.AddDays(-intIniMaxDays)

        ' Purge old versions of the Ini file

        Dim strIniFolder As String = strExecutionDirectory & "iniBackup\"

        Try

            If Directory.Exists(strIniFolder) Then

                Dim strFiles() As String = Directory.GetFiles(strIniFolder)
                Dim lstFiles As New List(Of String)
                For Each strFile As String In strFiles
                    If strFile.EndsWith(".ini") Then
                        lstFiles.Add(strFile)

                        ' Find the date of the most recent backed up ini file
                        Dim dttFile As DateTime = GetIniDateTime(strFile)
                        If dttFile > dttLastIniBackupOnDisk Then
                            dttLastIniBackupOnDisk = dttFile
                        End If
                    End If
                Next

                ' Sort the list in ascending date order (oldest first)
                lstFiles.Sort()

                Dim intCount As Integer = lstFiles.Count

                ' For each file, keep if we have not reached the minimum; otherwise compare the max file age
                For Each strFile As String In lstFiles
                    ' The oldest files go first, and the purge stops once 7 remain. For example,
                    ' with 10 files of which 5 are older than 14 days, the 3 oldest are deleted
                    ' and the count stops at 7.
                    If intCount <= intIniMinDays Then
                        Exit For
                    End If

                    Dim dttFile As DateTime = GetIniDateTime(strFile)

                    If dttFile < dttPurgeDate Then
                        Try
                            File.Delete(strFile)
                            ' A failed delete is skipped without lowering the count, so the next
                            ' old file is tried.
                            intCount -= 1
                        Catch
                        End Try
                    End If
                Next
            End If

        Catch
        End Try

        ' Any error ends the purge quietly, and the newest date found so far is still returned.
        Return dttLastIniBackupOnDisk

    End Function

    Private Function GetIniDateTime(ByVal strFile As String) As DateTime
        Dim dttFile As DateTime = Nothing

        Dim strName As String = Path.GetFileName(strFile)
        Dim intIdx As Integer = strName.LastIndexOf("_")
        ' A file name with no underscore, or too short after it, yields DateTime.MinValue, which
        ' never counts as the newest backup and always falls before the purge date.
        If intIdx > 0 AndAlso strName.Length >= intIdx + 15 Then
            dttFile = ParseNetworkDate(strName.Substring(intIdx + 1, 14), #1/1/1990#, "")
        End If

        Return dttFile

    End Function

End Class
