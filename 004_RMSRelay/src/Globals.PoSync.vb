Option Strict Off
Option Explicit On

Partial Public Module Globals

#Region "Post office sync"
    Private Const strPoSyncPasswordPrefix As String = "WLENC"   ' Marks an encrypted password in a packed sync station

    ''' <summary>
    ''' A callsign as the sync network names it: trimmed, upper case, with "_" for "-" (it becomes
    ''' part of the Pending_/Sent_ table names). An empty argument gives this site's own name.
    ''' </summary>
    Public Function PoSyncCallsign(Optional ByVal strCallsign As String = "") As String
        If String.IsNullOrEmpty(strCallsign) OrElse strCallsign.Trim = "" Then strCallsign = strSiteCallsign
        If strCallsign Is Nothing Then Return ""
        Return strCallsign.Trim.ToUpper.Replace("-"c, "_"c)
    End Function

    Public Function PoSyncEnabled() As Boolean
        Return blnPoSyncEnable AndAlso objPostOfficeSync IsNot Nothing
    End Function

    ''' <summary>
    ''' Makes the sync scheduler look at a station within intSeconds, unless it is already due
    ''' sooner or an outgoing session to it is running (which reschedules it when it ends).
    ''' </summary>
    Public Sub PoScheduleSend(ByVal strCallsign As String, ByVal intSeconds As Integer)
        Try
            SyncLock objDicPoSyncStationsLock
                If strCallsign Is Nothing OrElse Not dicPoSyncStations.ContainsKey(strCallsign) Then Exit Sub
                Dim objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = dicPoSyncStations(strCallsign)
                If objStation.thrOutgoingThread IsNot Nothing Then Exit Sub
                Dim dttSend As Date = Date.UtcNow.AddSeconds(intSeconds)
                If dttSend < objStation.dttNextSend Then objStation.dttNextSend = dttSend
            End SyncLock
        Catch ex As Exception
            Exception("[PoScheduleSend] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' The attributes of a sync station as stored in the database, the XML that
    ''' PoSyncUnpackAttributes (Main.7) reads: callsign, address, password, note, port, latitude,
    ''' longitude and enable ("1"/"0"). A password is stored encrypted, "WLENC" and the hex of
    ''' Encrypt(password, strPasswordKey), which DecryptString reads back.
    ''' </summary>
    Public Function PackPoSyncStation(ByVal objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) As String
        Dim strPassword As String = ""
        If Not String.IsNullOrEmpty(objStation.strPassword) Then
            strPassword = strPoSyncPasswordPrefix & ByteArrayToHexString(Encrypt(objStation.strPassword, strPasswordKey))
        End If
        Dim objXml As New XMLlib.XMLclass
        objXml.BeginRecord(2)
        objXml.BeginBlock("po_sync_station")
        objXml.AddElement("callsign", objStation.strCallsign)
        objXml.AddElement("address", objStation.strAddress)
        objXml.AddElement("password", strPassword)
        objXml.AddElement("note", objStation.strNote)
        objXml.AddElement("port", objStation.intPort.ToString)
        objXml.AddElement("latitude", objStation.strLatitude)
        objXml.AddElement("longitude", objStation.strLongitude)
        objXml.AddElement("enable", If(objStation.blnEnable, "1", "0"))
        objXml.EndBlock()
        Return objXml.EndRecord()
    End Function

    ''' <summary>
    ''' The known sync station a connection comes from: the callsign it gave when we know it (its
    ''' address is then remembered as the station's last IP), else the station last seen at, or
    ''' configured with, that IP address; "" when there is none.
    ''' </summary>
    Public Function LookupPoSyncCallsign(ByVal strCallsign As String, ByVal strIPAddress As String) As String
        SyncLock objDicPoSyncStationsLock
            If strCallsign IsNot Nothing AndAlso dicPoSyncStations.ContainsKey(strCallsign) Then
                If Not String.IsNullOrEmpty(strIPAddress) Then dicPoSyncStations(strCallsign).strIP = strIPAddress
                Return strCallsign
            End If
            If String.IsNullOrEmpty(strIPAddress) Then Return ""
            For Each objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation In dicPoSyncStations.Values
                If SameIPAddress(objStation.strIP, strIPAddress) OrElse SameIPAddress(objStation.strAddress, strIPAddress) Then Return objStation.strCallsign
            Next
        End SyncLock
        Return ""
    End Function

    ''' <summary>
    ''' The sync station already listed with this address and port, "" when there is none.
    ''' </summary>
    Public Function LookupPoStationByIP(ByVal strIPAddress As String, ByVal intPort As Integer) As String
        If String.IsNullOrEmpty(strIPAddress) Then Return ""
        SyncLock objDicPoSyncStationsLock
            For Each objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation In dicPoSyncStations.Values
                If objStation.intPort = intPort AndAlso (SameIPAddress(objStation.strAddress, strIPAddress) OrElse SameIPAddress(objStation.strIP, strIPAddress)) Then Return objStation.strCallsign
            Next
        End SyncLock
        Return ""
    End Function

    Private Function SameIPAddress(ByVal strFirst As String, ByVal strSecond As String) As Boolean
        If String.IsNullOrEmpty(strFirst) OrElse String.IsNullOrEmpty(strSecond) Then Return False
        Return CompareIP(strFirst.Trim, strSecond.Trim)
    End Function

    ''' <summary>
    ''' Reads the sync password that DialogPostOficeSync keeps in [Post Office Sync] "Password";
    ''' blnPoSyncPasswordReady tells that it was read (an empty password means no password).
    ''' </summary>
    Public Sub LoadPostOfficeSyncPassword()
        Try
            strPoSynPassword = objINIFile.GetString("Post Office Sync", "Password", "").Trim
            blnPoSyncPasswordReady = True
        Catch ex As Exception
            blnPoSyncPasswordReady = False
            Exception("[LoadPostOfficeSyncPassword] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "SQL database"
    ''' <summary>
    ''' True when the relay works from its local network database (RMSDatabaseLib, objSQLdatabase)
    ''' instead of the central web services: the master RMS keeps it.
    ''' </summary>
    Public Function UseSQLdatabase() As Boolean
        Return blnIsMasterRMS
    End Function

    ''' <summary>
    ''' True when the network database is refreshed from the Internet with each propagation
    ''' update: "Auto update network database" on a station allowed to be the master RMS.
    ''' </summary>
    Public Function AutoUpdateMasterDatabase() As Boolean
        Return blnAutoUpdateMasterDatabase And blnAllowMasterRMS
    End Function

    ''' <summary>
    ''' Creates and opens objSQLdatabase, Network.db in the Data folder (created with its tables
    ''' when missing); an open database is kept. False on failure, which is logged when
    ''' blnLogErrors is set (callers that report it themselves pass False).
    ''' </summary>
    Public Function InitializeSQLdatabase(Optional ByVal blnLogErrors As Boolean = True) As Boolean
        Dim strError As String = ""
        Try
            SyncLock objDatabaseLock
                If objSQLdatabase IsNot Nothing Then Return True
                Dim objDatabase As New RMSDatabaseLib.RMSDatabaseLib
                If Not objDatabase.SetParameters(If(strBaseCallsign, ""), If(strServiceCodes, ""), If(strDataDirectory, ""), "Network.db") Then
                    strError = "A callsign and the Data folder are needed"
                Else
                    If strLogsDirectory IsNot Nothing Then objDatabase.SetLogsFolder(strLogsDirectory)
                    If objDatabase.InitializeDatabase() Then
                        objSQLdatabase = objDatabase
                        Return True
                    End If
                    strError = objDatabase.LastException()
                End If
            End SyncLock
        Catch ex As Exception
            strError = ex.Message
        End Try
        If blnLogErrors Then Exception("[InitializeSQLdatabase] " & strError, False)
        Return False
    End Function

    Public Sub CloseSQLdatabase()
        Try
            SyncLock objDatabaseLock
                If objSQLdatabase Is Nothing Then Exit Sub
                objSQLdatabase.CloseDatabase()
                objSQLdatabase = Nothing
            End SyncLock
        Catch ex As Exception
            Exception("[CloseSQLdatabase] " & ex.Message, False)
        End Try
    End Sub
#End Region

End Module
