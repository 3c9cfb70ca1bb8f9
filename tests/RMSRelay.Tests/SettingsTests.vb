''' <summary>
''' The start-up path that needs no window: settings saved with SavePropertiesData are read back
''' by GetPropertiesData* and by the direct ini reads (section "Properties", same key), also after
''' the ini file is loaded again.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly strIniFile As String

    ''' <summary>
    ''' Set up as Main_Load does: an INIFile, then the execution folder. INIFile takes a name that
    ''' starts with "\" or holds ":\" as the whole path; on Linux the temp path is written with
    ''' backslashes, which MONO_IOMAP=all maps back.
    ''' </summary>
    Public Sub New()
        strFolder = Path.Combine(Path.GetTempPath(), "RMSRelaySettings" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strFolder)
        strIniFile = strFolder & "RMS Relay.ini"
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")

        RMS_Relay.Globals.objINIFile = New INIFile(strIniFile, True, False)
        RMS_Relay.Globals.strExecutionDirectory = strFolder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RMS_Relay.Globals.objINIFile = Nothing
        Try
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub SavedSettingsAreReadBackThroughBothPaths()
        RMS_Relay.Globals.SavePropertiesData("Base Callsign", "N0CALL")
        RMS_Relay.Globals.SavePropertiesData("HF Message Size", 90000)
        RMS_Relay.Globals.SavePropertiesData("HF Inbound Restrictions", True)

        Assert.Equal("N0CALL", RMS_Relay.Globals.GetPropertiesDataString("Base Callsign", ""))
        Assert.Equal(90000, RMS_Relay.Globals.GetPropertiesDataInteger("HF Message Size", 120000))
        Assert.True(RMS_Relay.Globals.GetPropertiesDataBoolean("HF Inbound Restrictions", False))
        Assert.Equal("90000", RMS_Relay.Globals.objINIFile.GetString("Properties", "HF Message Size", ""))

        ' Written the other way round: a direct ini write is what GetPropertiesData reads.
        RMS_Relay.Globals.objINIFile.WriteInteger("Properties", "OperatingMode", 4)
        Assert.Equal(4, RMS_Relay.Globals.GetPropertiesDataInteger("OperatingMode", 1))

        ' The values are in the file: a new INIFile on it (a restart) reads them.
        Dim objReloaded As New INIFile(strIniFile, True, True)
        Assert.Equal("N0CALL", objReloaded.GetString("Properties", "Base Callsign", ""))
        Assert.Equal(90000, objReloaded.GetInteger("Properties", "HF Message Size", 0))
        Assert.True(objReloaded.GetBoolean("Properties", "HF Inbound Restrictions", False))
        Assert.Equal(4, objReloaded.GetInteger("Properties", "OperatingMode", 0))
    End Sub

    <Fact>
    Public Sub MissingOrBadValuesGiveTheDefault()
        ' A missing key gives the default, which is then stored under that key.
        Assert.Equal(15, RMS_Relay.Globals.GetPropertiesDataInteger("Radio network start delay", 15))
        Assert.Equal("15", RMS_Relay.Globals.objINIFile.GetString("Properties", "Radio network start delay", ""))

        ' A value that is not a number gives the integer default and stays as it was.
        RMS_Relay.Globals.SavePropertiesData("Hop Delay", "30;True;False")
        Assert.Equal(0, RMS_Relay.Globals.GetPropertiesDataInteger("Hop Delay", 0))
        Assert.Equal("30;True;False", RMS_Relay.Globals.objINIFile.GetString("Properties", "Hop Delay", ""))

        RMS_Relay.Globals.SavePropertiesData("Allow diagnostic sends", "maybe")
        Assert.True(RMS_Relay.Globals.GetPropertiesDataBoolean("Allow diagnostic sends", True))
    End Sub

End Class
