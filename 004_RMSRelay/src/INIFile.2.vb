' Keeps an INI settings file in memory as a dictionary of sections, each a dictionary of key/value
' strings, and writes the whole file back after every change. Section and key lookups are
' case-insensitive linear scans, so a name keeps the spelling it was first stored with. Load
' rebuilds the dictionaries from disk while blnLoading suppresses the per-line flushes, then saves
' once. The typed getters fall back to the caller's default when a value is missing, empty or
' unconvertible. CheckBackupIni, throttled to one check every 2 hours, copies the file into
' iniBackup at most once per 23 hours and purges old copies.
Option Compare Text

Imports System.IO
Imports System.Text

Public Class INIFile

	''' <summary>
	''' Guards dicSections for every read and write. Flush takes no lock itself; FlushTry locks
	''' while it builds and writes the text.
	''' </summary>
	Private objINIFileLock As New Object
	Private strFilePath As String
	Private blnReadOnly As Boolean = False

	''' <summary>
	''' True only while Load parses lines, so each WriteRecord's Flush returns at once and the file
	''' is written once at the end instead of after every line; a Flush from another thread during a
	''' load is skipped as well.
	''' </summary>
	Private blnLoading As Boolean = False
	''' <summary>
	''' Section name to (key to value); the Dictionary keys themselves are case-sensitive, which is
	''' why FindSection and FindKey scan instead of indexing.
	''' </summary>
	Private dicSections As Dictionary(Of String, Dictionary(Of String, String))

	''' <summary>
	''' blnRead makes FlushTry report success without writing, so changes live only in memory.
	''' </summary>
	Public Sub New(Optional strFileName As String = "", Optional blnLoadFile As Boolean = True, Optional blnRead As Boolean = False)

		blnReadOnly = blnRead

		' set file path
		If Application.StartupPath.IndexOf("Source") = -1 Then
			'running in published folder
			Globals.strExecutionDirectory = Application.StartupPath & "\"
		Else
			'running in solution
			Globals.strExecutionDirectory = Path.Combine(Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "RMS\RMS Relay\")
		End If

		If strFileName IsNot Nothing AndAlso strFileName <> "" Then
			' "C:\x.ini" or "\share\x.ini" is used as given; "Other.ini" becomes
			' strExecutionDirectory & "Other.ini".
			If strFileName.StartsWith("\") Or strFileName.Contains(":\") Then
				strFilePath = strFileName
			Else
				strFilePath = Globals.strExecutionDirectory & strFileName
			End If
		Else
			strFilePath = Globals.strExecutionDirectory & Application.ProductName & ".ini"
		End If

		dicSections = New Dictionary(Of String, Dictionary(Of String, String))

		If blnLoadFile Then Load()

	End Sub

	Public Sub DeleteSection(strSection As String)

		Dim blnDeleted As Boolean = False

		SyncLock objINIFileLock

			' Swaps in the stored spelling so Remove hits the exact key; Nothing means no such
			' section and nothing is saved.
			strSection = FindSection(strSection)

			If strSection IsNot Nothing Then
				dicSections.Remove(strSection)
				blnDeleted = True
			End If

		End SyncLock

		If blnDeleted Then Flush()

	End Sub

	Public Sub DeleteKey(strSection As String, strKey As String)

		Dim blnDeleted As Boolean = False

		SyncLock objINIFileLock

			strSection = FindSection(strSection)

			If strSection IsNot Nothing Then
				strKey = FindKey(strSection, strKey)
				If strKey IsNot Nothing Then
					dicSections(strSection).Remove(strKey)
					blnDeleted = True
				End If
			End If

		End SyncLock

		If blnDeleted Then Flush()

	End Sub

	Public Function Load(Optional ByVal blnLogErrors As Boolean = True) As Boolean

		Dim blnSuccess As Boolean = True

		SyncLock objINIFileLock

			blnLoading = True

			' A fresh "Main" is always present, so it is saved even when the file has none. Keys
			' that come before any header go into a section named "".
			dicSections.Clear()
			dicSections.Add("Main", New Dictionary(Of String, String))

			If IO.File.Exists(strFilePath) Then

				Dim strLine As String, strArr() As String, strSection As String = "", strErr As String = ""
				Dim strByLines() As String

				' Up to six read attempts with a 2-second sleep after each failure, about 12
				' seconds at worst, all while holding the lock; strErr keeps only the last
				' failure.
				Dim intTry As Integer = 0
				Do
					strErr = ""
					Try
						strByLines = IO.File.ReadAllLines(strFilePath)
						Exit Do
					Catch ex As Exception
						strErr = Err.Description
					End Try
					Threading.Thread.Sleep(2000)
					intTry += 1
				Loop Until intTry > 5
				If strErr <> "" Then
					blnSuccess = False
					If blnLogErrors Then
						Globals.Exception("[INIFile.Load] " & Err.Description, False)
					End If
				Else

					Try
						For intPtr As Integer = 0 To strByLines.Length - 1
							strLine = strByLines(intPtr).Trim
							' Requiring more than two characters keeps "[]" from becoming a
							' section. Every bracket is removed, so "[Ports[2]]" becomes "Ports2".
							' A repeated header, in any case, reuses the existing section.
							If strLine.StartsWith("[") And strLine.EndsWith("]") And strLine.Length > 2 Then
								strLine = strLine.Replace("[", "").Replace("]", "")
								If FindSection(strLine) Is Nothing Then
									dicSections.Add(strLine, New Dictionary(Of String, String))
								End If
								strSection = strLine
							Else
								strArr = strLine.Split(New Char() {"="c}, 2)
								' Lines with no "=" are skipped, and the resave below leaves them
								' out of the file. Everything after the first "=" is the value.
								If strArr.Length = 2 Then
									strArr(0) = strArr(0).Trim
									strArr(1) = strArr(1).Trim
									If strArr(0) <> "" Then
										' A repeated key overwrites the earlier value, so the last
										' occurrence in the file wins.
										WriteRecord(strSection, strArr(0), strArr(1))
									End If
								End If
							End If
						Next
						blnSuccess = True
					Catch ex As Exception
						If blnLogErrors Then
							Globals.Exception("[INIFile.Load] " & Err.Description, False)
						End If
						blnSuccess = False
					End Try

				End If

			Else
				' A missing file reports failure, but the flush below still runs and creates the
				' file.
				blnSuccess = False

			End If

			blnLoading = False

		End SyncLock

		' After a successful read, rewrites the file in normalised form. If the file was missing,
		' this creates it with an empty [Main].
		If blnSuccess OrElse Not IO.File.Exists(strFilePath) Then Flush() ' resave file

		Return blnSuccess

	End Function

	Public Sub Flush()

		' Any call during Load is dropped rather than queued; Load saves once itself when it
		' finishes.
		If blnLoading Then Exit Sub

		' Makes up to nine attempts, 1 second apart; a final failure is logged.
		For intCtr = 0 To 8
			If FlushTry() Then Exit Sub
			Threading.Thread.Sleep(1000)
		Next
		Globals.Exception("[INIFile.Flush] Unable to save " & strFilePath, False)

	End Sub

	Public Function FlushTry() As Boolean

		' Returning True keeps Flush from retrying and logging for a read-only instance.
		If blnReadOnly Then Return True

		Dim blnSuccess As Boolean = True
		Dim sb As New StringBuilder

		SyncLock objINIFileLock

			For Each strSection In dicSections.Keys
				' Each section is preceded by a blank line and written as "[name]", then one
				' "key=value" line per entry.
				sb.AppendLine(vbCrLf & "[" & strSection & "]")
				For Each strKey In dicSections(strSection).Keys
					Dim strValue = dicSections(strSection)(strKey)
					sb.AppendLine(strKey & "=" & strValue)
				Next
			Next

			Try
				' A write failure, for example a locked file, returns False so Flush sleeps and
				' tries again.
				File.WriteAllText(strFilePath, sb.ToString)
			Catch ex As Exception
				blnSuccess = False
			End Try

		End SyncLock

		Return blnSuccess

	End Function

	Public Function ParameterExists(strSection As String, strKey As String) As Boolean

		Dim blnSuccess As Boolean = False

		SyncLock objINIFileLock
			Dim strFound = FindKey(strSection, strKey)
			' Only checks that the key exists; unlike GetRecord, an empty value still counts as
			' present.
			If strFound IsNot Nothing AndAlso strFound <> "" Then
				blnSuccess = True
			End If
		End SyncLock

		Return blnSuccess

	End Function

	Public Function GetBoolean(strSection As String, strKey As String, blnDefault As Boolean) As Boolean

		Dim blnNewValue As Boolean
		Try
			' Text CBool cannot convert, such as "yes", throws and yields blnDefault.
			blnNewValue = CBool(GetRecord(strSection, strKey, blnDefault.ToString))
		Catch ex As Exception
			blnNewValue = blnDefault
		End Try

		Return blnNewValue

	End Function

	Public Function GetInteger(strSection As String, strKey As String, intDefault As Integer) As Integer

		Dim intNewValue As Integer
		Try
			' Non-numeric text falls back to intDefault; CInt rounds fractional text, so "2.5"
			' gives 2.
			intNewValue = CInt(GetRecord(strSection, strKey, intDefault.ToString))
		Catch ex As Exception
			intNewValue = intDefault
		End Try

		Return intNewValue

	End Function

	Public Function GetDouble(strSection As String, strKey As String, dblDefault As Double) As Double

		Dim dblNewValue As Double
		Try
			dblNewValue = Globals.ConvertStringToDouble(GetRecord(strSection, strKey, dblDefault.ToString), "ini.GetDouble")
		Catch ex As Exception
			dblNewValue = dblDefault
		End Try

		Return dblNewValue

	End Function

	Public Function GetString(strSection As String, strKey As String, strDefault As String) As String

		Return GetRecord(strSection, strKey, strDefault)

	End Function

	Public Function GetDateTime(strSection As String, strKey As String, Optional ByVal dttDefaultDate As Date = #1/1/1990#) As Date

		Dim strValue As String = GetRecord(strSection, strKey, "")
		' Any value that is not exactly 14 characters, empty included, returns the default without
		' parsing.
		If strValue.Length <> 14 Then Return dttDefaultDate

		Return ParseNetworkDate(strValue, dttDefaultDate, "Get .ini value: " & strSection & "/" & strKey)

	End Function

	Public Function GetIniDate(strSection As String, strItem As String) As Date

		'get .ini value
		Dim strValue = GetString(strSection, strItem, "").Replace(".", ":")
		If strValue = "" Then Return DateTime.MinValue

		Try
			Return CDate(strValue)
		Catch
			Return DateTime.MinValue
		End Try

	End Function

#Region "Writing"

	Private Function GetRecord(strSection As String, strKey As String, strDefault As String) As String

		SyncLock objINIFileLock

			strSection = FindSection(strSection)

			If strSection IsNot Nothing Then
				strKey = FindKey(strSection, strKey)
				If strKey IsNot Nothing Then
					' An empty stored value is treated as missing, so "Port=" returns strDefault.
					If dicSections(strSection)(strKey) IsNot Nothing AndAlso dicSections(strSection)(strKey).Length > 0 Then
						Return dicSections(strSection)(strKey)
					End If
				End If
			End If

		End SyncLock

		Return strDefault ' no record found

	End Function

	Public Sub WriteBoolean(strSection As String, strKey As String, blnValue As Boolean)

		WriteRecord(strSection, strKey, blnValue.ToString)

	End Sub

	Public Sub WriteInteger(strSection As String, strKey As String, intValue As Integer)

		WriteRecord(strSection, strKey, intValue.ToString)

	End Sub

	Public Sub WriteDouble(strSection As String, strKey As String, dblValue As Double)

		WriteRecord(strSection, strKey, dblValue.ToString)

	End Sub

	Public Sub WriteString(strSection As String, strKey As String, strValue As String)

		If strValue Is Nothing Then strValue = ""

		WriteRecord(strSection, strKey, strValue)

	End Sub

	Public Sub WriteDateTime(strSection As String, strKey As String, dttDate As Date)

		WriteRecord(strSection, strKey, Globals.FormatNetworkDate(dttDate))

	End Sub

	''' <summary>
	''' A missing section or key is created with the caller's spelling; an existing key keeps its
	''' stored spelling and only its value is replaced. Every call saves the whole file unless Load
	''' is running.
	''' </summary>
	Private Sub WriteRecord(strSection As String, strKey As String, strValue As String)

		Dim strFoundSection, strFoundKey As String

		SyncLock objINIFileLock
			strFoundSection = FindSection(strSection)
			If strFoundSection Is Nothing Then
				strFoundSection = strSection
				dicSections.Add(strFoundSection, New Dictionary(Of String, String))
			End If
			strFoundKey = FindKey(strFoundSection, strKey)
			If strFoundKey Is Nothing Then
				strFoundKey = strKey
				dicSections(strFoundSection).Add(strFoundKey, strValue)
			Else
				With dicSections(strFoundSection)
					.Remove(strFoundKey)
					.Add(strFoundKey, strValue)
				End With
			End If
		End SyncLock

		Flush()

	End Sub

#End Region

#Region "Find"

	Private Function FindSection(strSection As String) As String

		Dim strFound As String = Nothing
		' strSection must not be Nothing, since ToLower would throw.
		strSection = strSection.ToLower
		For Each kvp In dicSections
			If kvp.Key.ToLower = strSection Then
				strFound = kvp.Key
				Exit For
			End If
		Next

		Return strFound

	End Function

	Private Function FindKey(strSection As String, strKey As String) As String

		Dim strFound As String = Nothing
		' Resolves the section itself, so callers can pass the caller's spelling of both names.
		strKey = strKey.ToLower
		strSection = FindSection(strSection)
		If strSection IsNot Nothing Then
			Dim dicValues = dicSections(strSection)
			For Each kvp In dicValues
				If kvp.Key.ToLower = strKey Then
					strFound = kvp.Key
					Exit For
				End If
			Next
		End If

		Return strFound

	End Function

#End Region

#Region "Backup"

	Public Sub CheckBackupIni()

		' only backup once every 2 hours as needed

		If blnLoading Then Exit Sub

		' dttLastIniBackup is shared module state, so at most one check runs per 2 hours however
		' many instances exist.
		If (DateTime.UtcNow - dttLastIniBackup).TotalHours < 2 Then Exit Sub

		SyncLock objINIFileLock

			' Leaving here releases the lock and skips the timestamp update, so the check repeats
			' on the next call.
			If strBaseCallsign = "" Then Exit Sub

			' back up the ini file if it's been more than 23 hours since the last backup

			Dim dttLastBackup As DateTime = PurgeIniBackups()
			' For example, a newest backup 23.5 hours old triggers a copy. The timestamp is
			' updated whether or not a copy was made.
			If (DateTime.UtcNow - dttLastBackup).TotalHours >= 23 Then BackupIniFile()
			dttLastIniBackup = DateTime.UtcNow

		End SyncLock

	End Sub

	Private Sub BackupIniFile()

		' called by CheckBackupIni only if an ini file needs to be backed up

		' create backup folder if it doesn't exist

		Dim strBackupFolder As String = strExecutionDirectory & "iniBackup\"
		Try
			If Not Directory.Exists(strBackupFolder) Then
				Directory.CreateDirectory(strBackupFolder)
			End If
		Catch
			Globals.Exception("[BackupIniFile] Unable to create iniBackup folder. " & Err.Description, False)
			Exit Sub
		End Try

		Dim strNow As String = FormatNetTime()
		' Copies the default-named file in the execution directory, not strFilePath, so an
		' instance opened with another file name still backs up ProductName.ini.
		Dim strFileName As String = strExecutionDirectory & Application.ProductName & ".ini"
		Dim strBackupFile As String = strBackupFolder & Application.ProductName & "_" & strNow & ".ini"

		Try
			FileCopy(strFileName, strBackupFile)
		Catch ex As Exception
			Globals.Exception("[BackupIniFile] " & Err.Description, False)
			Exit Sub
		End Try

	End Sub

	Private Function PurgeIniBackups() As DateTime

		' called by CheckBackupIni

		' purges ini backup files
		' returns newest backup date/time (for deciding whether to back up ini file for today)

		Static intMinDays As Integer = 14
		' Static, so the limits persist between calls: a file is deleted only if it is older than
		' 14 days and more than 7 backups remain.
		Static intMinFiles As Integer = 7

		Dim dttNewestIniBackup As DateTime = DateTime.MinValue

		Dim dttOldest As DateTime = DateTime.UtcNow.AddDays(-intMinDays)

		' purge iniBackup files
		Dim strBackupFolder As String = strExecutionDirectory & "iniBackup\"

		Try
			If Directory.Exists(strBackupFolder) Then
				Dim strFiles() As String = Directory.GetFiles(strBackupFolder)
				Dim lstDirectory As List(Of String) = New List(Of String)

				' get newest backup
				For Each strFile In strFiles
					' The newest date is taken over all backups, including any the loop below then
					' deletes.
					If strFile.EndsWith(".ini") Then
						lstDirectory.Add(strFile)
						' get datetime from file name
						Dim dttFileDate As DateTime = GetIniDateTime(strFile)
						If dttFileDate > dttNewestIniBackup Then dttNewestIniBackup = dttFileDate
					End If
				Next

				' sort file list
				lstDirectory.Sort()

				' remove oldest files
				Dim intNumFiles As Integer = lstDirectory.Count
				For Each strFile As String In lstDirectory
					' quit if we've only got the minimum files left
					If intNumFiles <= intMinFiles Then Exit For
					' don't purge ini files newer than x days
					If GetIniDateTime(strFile) >= dttOldest Then Continue For
					Try
						File.Delete(strFile)
						intNumFiles -= 1
					Catch
						' ignore
					End Try
				Next
			End If
		Catch

			' ignore folder errors

		End Try

		Return dttNewestIniBackup

	End Function

	Private Function GetIniDateTime(strFile As String) As DateTime

		' gets datetime from ini file name
		' INI file name format is ProductName_yyyyMMddHHmmss.ini

		' returns a date time 

		Dim dttFileDate As DateTime = DateTime.MinValue

		' Only the file name is searched, so "_" in the folder path is ignored. Fewer than 14
		' characters after it throws, which ends the purge in PurgeIniBackups'
		' Catch.
		Dim strName As String = Path.GetFileName(strFile)
		Dim intPtr As Integer = strName.IndexOf("_")

		If intPtr > 0 Then
			' A stamp ParseNetworkDate cannot read gives 1990-01-01, which sorts as oldest and is
			' purged first once the 7-file minimum is exceeded.
			dttFileDate = ParseNetworkDate(strName.Substring(intPtr + 1, 14), #1/1/1990#, "")
		End If

		Return dttFileDate

	End Function

#End Region

End Class
