Public NotInheritable Class MailAccessControl

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Ten failures on one key lock that key for ten minutes. The counter then restarts at zero, so
    ''' the next lock needs ten more failures.
    ''' </summary>
    Private Const intMaxFailedLoginAttempts As Integer = 10
    Private Const intLoginLockoutMinutes As Integer = 10
    ''' <summary>
    ''' Caps the entries in each lockout dictionary. Once a dictionary is full, a new key is tracked
    ''' only if an unlocked entry can be evicted first.
    ''' </summary>
    Private Const intMaxTrackedLoginEntries As Integer = 4096
    Private Shared ReadOnly BlockedAddresses As New List(Of String)
    Private Shared _lastBlockedAddressesUpdate As DateTime = DateTime.Now.AddDays(-1)

    ''' <summary>
    ''' Keyed by the MakeAccountSourceKey string, so failures on one account from one address do not
    ''' lock that account from other addresses.
    ''' </summary>
    Private Shared ReadOnly dicAccountSourceLockouts As New Dictionary(Of String, LoginAttemptState)
    ''' <summary>
    ''' Keyed by source IP alone, counting failures across every account tried from that address.
    ''' </summary>
    Private Shared ReadOnly dicSourceLockouts As New Dictionary(Of String, LoginAttemptState)
    ''' <summary>
    ''' Guards both lockout dictionaries. Every read, prune and update of them runs under this lock,
    ''' because Dictionary has no thread safety of its own.
    ''' </summary>
    Private Shared ReadOnly objLoginAttemptLock As New Object

    ''' <summary>
    ''' Per-key failure state. LockedUntilUtc at MinValue means the key was never locked, and
    ''' LastFailureUtc decides when an idle entry is pruned or evicted.
    ''' </summary>
    Private Class LoginAttemptState
        Public FailedCount As Integer = 0
        Public LockedUntilUtc As DateTime = DateTime.MinValue
        Public LastFailureUtc As DateTime = DateTime.MinValue
    End Class

    ''' <summary>
    ''' Checks run in order: the stored password, then post-office mode without passwords (which
    ''' accepts any credentials), then ValidatePassword. Lockout state is not consulted here;
    ''' GetLockoutMinutesRemaining and the Record methods are separate calls.
    ''' </summary>
    Public Shared Function IsAccountAuthorized(ByVal account As String, ByVal password As String) As Boolean
        Dim objEmailAuthorizedEntry As EmailAuthorizedEntry
        Dim blnResult As Boolean

        objEmailAuthorizedEntry = objLocalDatabase.EmailAuthorizedGet(ImapFixUsername(account))
        ' With no stored entry the comparison is skipped and the later branches decide.
        If Not objEmailAuthorizedEntry Is Nothing AndAlso ConstantTimeEquals(objEmailAuthorizedEntry.Password, password) Then
            blnResult = True
        ElseIf enmOperatingMode = OperatingMode.PostOffice And Not blnPostOfficePasswords Then
            blnResult = True
        Else
            blnResult = ValidatePassword(account, password)
        End If
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns the stored password for the account, or "---" when the database has no entry for it.
    ''' </summary>
    Public Shared Function EmailPassword(ByVal strCallsign As String) As String
        Dim objEmailAuthorizedEntry As EmailAuthorizedEntry

        objEmailAuthorizedEntry = objLocalDatabase.EmailAuthorizedGet(ImapFixUsername(strCallsign))
        If Not objEmailAuthorizedEntry Is Nothing Then
            Return objEmailAuthorizedEntry.Password
        End If

        Return "---"
    End Function

    Public Shared Function VerifyPassword(ByVal callsign As String, ByVal password As String) As Boolean

        Return IsAccountAuthorized(callsign, password)

    End Function

    Public Shared Function IsValidSourceAddress(ByVal address As String) As Boolean

        Return True

    End Function

    Public Shared Function IsSpecialAccessAllowed(ByVal callsign As String) As Boolean

        Return False

    End Function

    Private Shared Function IsAddressBlocked(ByVal address As String) As Boolean

        Return False

    End Function

    Private Shared Function IsAddressAllowed(ByVal address As String) As Boolean

        Return True

    End Function

    Private Shared Function MakeAccountSourceKey(ByVal strAccount As String, ByVal strSourceIP As String) As String

        Return ImapFixUsername(strAccount) & "|" & strSourceIP

    End Function

    ''' <summary>
    ''' Returns the larger of the account-plus-source and source-only remaining times, so either
    ''' lock blocks the login; 0 means not locked. Expired entries are pruned first under the same
    ''' lock.
    ''' </summary>
    Public Shared Function GetLockoutMinutesRemaining(ByVal strAccount As String, ByVal strSourceIP As String) As Integer
        Dim dttNow As DateTime
        Dim intMinutesRemaining As Integer
        Dim intSourceMinutesRemaining As Integer

        SyncLock objLoginAttemptLock
            dttNow = DateTime.UtcNow
            PruneExpiredEntries(dicAccountSourceLockouts, dttNow)
            PruneExpiredEntries(dicSourceLockouts, dttNow)

            intMinutesRemaining = MinutesRemaining(dicAccountSourceLockouts, MakeAccountSourceKey(strAccount, strSourceIP), dttNow)
            intSourceMinutesRemaining = MinutesRemaining(dicSourceLockouts, strSourceIP, dttNow)

            Return Math.Max(intMinutesRemaining, intSourceMinutesRemaining)
        End SyncLock
    End Function

    ''' <summary>
    ''' Partial minutes round up, so 2.1 minutes left reports 3. A missing key or a lock time in the
    ''' past reports 0.
    ''' </summary>
    Private Shared Function MinutesRemaining(ByVal dic As Dictionary(Of String, LoginAttemptState), ByVal strKey As String, ByVal dttNowUtc As DateTime) As Integer
        Dim objState As LoginAttemptState
        Dim dblMinutesRemaining As Double

        objState = Nothing
        If dic.TryGetValue(strKey, objState) Then
            dblMinutesRemaining = (objState.LockedUntilUtc - dttNowUtc).TotalMinutes
            If dblMinutesRemaining > 0 Then
                Return CInt(Math.Ceiling(dblMinutesRemaining))
            End If
        End If

        Return 0
    End Function

    Public Shared Sub RecordFailedLogin(ByVal strAccount As String, ByVal strSourceIP As String)
        Dim dttNow As DateTime

        SyncLock objLoginAttemptLock
            dttNow = DateTime.UtcNow
            PruneExpiredEntries(dicAccountSourceLockouts, dttNow)
            PruneExpiredEntries(dicSourceLockouts, dttNow)

            RecordFailure(dicAccountSourceLockouts, MakeAccountSourceKey(strAccount, strSourceIP), dttNow)
            RecordFailure(dicSourceLockouts, strSourceIP, dttNow)
        End SyncLock
    End Sub

    ''' <summary>
    ''' For a new key in a full dictionary, the oldest unlocked entry is evicted. If every entry is
    ''' locked, nothing is evicted and this failure goes untracked.
    ''' </summary>
    Private Shared Sub RecordFailure(ByVal dic As Dictionary(Of String, LoginAttemptState), ByVal strKey As String, ByVal dttNowUtc As DateTime)
        Dim objState As LoginAttemptState

        objState = Nothing
        If Not dic.TryGetValue(strKey, objState) Then
            If dic.Count >= intMaxTrackedLoginEntries Then
                RemoveOldestInactiveEntry(dic, dttNowUtc)
            End If
            If dic.Count >= intMaxTrackedLoginEntries Then
                Return
            End If
            objState = New LoginAttemptState
            dic(strKey) = objState
        End If

        ' A lock that has run out resets the counter, so a fresh run of ten failures is needed
        ' before the next lock.
        If objState.LockedUntilUtc <> DateTime.MinValue AndAlso objState.LockedUntilUtc <= dttNowUtc Then
            objState.FailedCount = 0
            objState.LockedUntilUtc = DateTime.MinValue
        End If

        objState.LastFailureUtc = dttNowUtc
        objState.FailedCount += 1
        ' On the tenth failure, the lock is set ten minutes ahead and the count is zeroed.
        ' Failures during a lock keep counting, and reaching ten again pushes LockedUntilUtc
        ' another ten minutes from that moment.
        If objState.FailedCount >= intMaxFailedLoginAttempts Then
            objState.LockedUntilUtc = dttNowUtc.AddMinutes(intLoginLockoutMinutes)
            objState.FailedCount = 0
        End If
    End Sub

    ''' <summary>
    ''' Removes an entry only when it is unlocked and its last failure was at least ten minutes ago.
    ''' For example, nine failures ending at 12:00 are forgotten from 12:10, so those nine no longer
    ''' count toward a lock.
    ''' </summary>
    Private Shared Sub PruneExpiredEntries(ByVal dic As Dictionary(Of String, LoginAttemptState), ByVal dttNowUtc As DateTime)
        Dim lstKeysToRemove As New List(Of String)
        Dim dttInactiveExpiryUtc As DateTime = dttNowUtc.AddMinutes(-intLoginLockoutMinutes)

        ' Keys are collected first and removed in a second loop, because changing a Dictionary
        ' during For Each throws.
        For Each objEntry As KeyValuePair(Of String, LoginAttemptState) In dic
            If objEntry.Value.LockedUntilUtc <= dttNowUtc AndAlso objEntry.Value.LastFailureUtc <= dttInactiveExpiryUtc Then
                lstKeysToRemove.Add(objEntry.Key)
            End If
        Next

        For Each strKey As String In lstKeysToRemove
            dic.Remove(strKey)
        Next
    End Sub

    ''' <summary>
    ''' Picks the unlocked entry with the earliest LastFailureUtc. Locked entries are never evicted,
    ''' so if all are locked the dictionary is left unchanged.
    ''' </summary>
    Private Shared Sub RemoveOldestInactiveEntry(ByVal dic As Dictionary(Of String, LoginAttemptState), ByVal dttNowUtc As DateTime)
        Dim strOldestKey As String = Nothing
        Dim dttOldestFailureUtc As DateTime = DateTime.MaxValue

        For Each objEntry As KeyValuePair(Of String, LoginAttemptState) In dic
            If objEntry.Value.LockedUntilUtc <= dttNowUtc AndAlso objEntry.Value.LastFailureUtc < dttOldestFailureUtc Then
                strOldestKey = objEntry.Key
                dttOldestFailureUtc = objEntry.Value.LastFailureUtc
            End If
        Next

        If strOldestKey IsNot Nothing Then
            dic.Remove(strOldestKey)
        End If
    End Sub

    ''' <summary>
    ''' Clears only the account-plus-source entry. The source-only count is untouched, so failures
    ''' against many accounts from one address can still lock that address.
    ''' </summary>
    Public Shared Sub RecordSuccessfulLogin(ByVal strAccount As String, ByVal strSourceIP As String)

        SyncLock objLoginAttemptLock
            dicAccountSourceLockouts.Remove(MakeAccountSourceKey(strAccount, strSourceIP))
        End SyncLock

    End Sub

End Class
