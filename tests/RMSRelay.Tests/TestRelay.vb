''' <summary>
''' What several test classes set up alike: a free loopback port, a relay's own folder, and
''' CR-ended lines on a connection.
''' </summary>
Friend Module TestRelay

    Friend Function FreeLoopbackPort() As Integer
        Dim objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, Net.IPEndPoint).Port
        objListener.Stop()
        Return intPort
    End Function

    ''' <summary>
    ''' The folders and ini of a relay under strRoot (ending in a separator), as Main_Load sets
    ''' them up; the ini starts with strIniText.
    ''' </summary>
    Friend Sub OpenRelayFolder(strRoot As String, strIniText As String)
        Directory.CreateDirectory(strRoot)
        Dim strIniFile As String = strRoot & "RMS Relay.ini"
        File.WriteAllText(strIniFile, strIniText)
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")
        RMS_Relay.Globals.objINIFile = New INIFile(strIniFile, True, False)
        RMS_Relay.Globals.strExecutionDirectory = strRoot
        RMS_Relay.Globals.strDataDirectory = strRoot & "Data" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strMessageDirectory = strRoot & "Messages" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strLogsDirectory = strRoot & "Logs" & Path.DirectorySeparatorChar
        For Each strFolder As String In {RMS_Relay.Globals.strDataDirectory, RMS_Relay.Globals.strMessageDirectory, RMS_Relay.Globals.strLogsDirectory}
            Directory.CreateDirectory(strFolder)
        Next
    End Sub

    ''' <summary>
    ''' Reads CR-ended lines from a telnet or sync connection.
    ''' </summary>
    Friend Function ReadLine(objStream As Net.Sockets.NetworkStream) As String
        Dim sbdLine As New StringBuilder
        Do
            Dim intByte As Integer = objStream.ReadByte()
            If intByte < 0 Then Return Nothing
            If intByte = 13 Then Return sbdLine.ToString
            If intByte <> 10 Then sbdLine.Append(ChrW(intByte))
        Loop
    End Function

    Friend Sub SendLine(objStream As Net.Sockets.NetworkStream, strLine As String)
        Dim bytLine() As Byte = Encoding.GetEncoding(28591).GetBytes(strLine & vbCr)
        objStream.Write(bytLine, 0, bytLine.Length)
    End Sub

End Module
