Imports System.Xml.Linq
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutRemote6
Imports GaldeLio.MyriadPlayoutRemote6.Connection
Imports Xunit

Public Class ConnectionSettingsTests

    <Theory>
    <InlineData(Settings.MyriadPlayoutModeEnum.SingleStationEngine, "N/A")>
    <InlineData(Settings.MyriadPlayoutModeEnum.MultiStation, "Station: 3 (Split Station)")>
    <InlineData(Settings.MyriadPlayoutModeEnum.PlayoutViaRES, "anna, Station: 9")>
    <InlineData(Settings.MyriadPlayoutModeEnum.Playout4, Nothing)>
    Public Sub DisplayIdDependsOnTheModeGroup(mode As Settings.MyriadPlayoutModeEnum, expected As String)
        ' Every case sets the same station, split flag, RES station and username, so only the mode
        ' decides the text: engine mode gives "N/A", multi-station shows station 3 with the split
        ' note, RES shows the user and station 9, and Playout4 gives Nothing.
        Dim settings As New Settings With {.MyriadPlayoutMode = mode, .StationId = 3, .IsSplitStation = True, .StationIdViaRes = 9, .Username = "anna"}
        Assert.Equal(expected, settings.DisplayId)
    End Sub

    <Fact>
    Public Sub ShowSummaryListsTheShownPanelsAndLeavesPanelsOutForUnsupportedModes()
        Dim settings As New Settings With {.ShowMediaPlayers = True, .ShowDashboard = True, .ShowClock = True, .ShowLog = True,
                                           .AllowLogEditsInCompactMode = True, .ShowSmartInfo = True, .ShowFavourites = True, .ShowVuMeters = True}
        ' The letters appear in a fixed order, one for each panel switched on.
        Assert.Equal("P,D,C,L,LC,S,F,V", settings.ShowSummary)

        settings.ShowDashboard = False
        ' Turning the dashboard off drops both D and C, so the clock is only listed while the
        ' dashboard is shown.
        Assert.Equal("P,L,LC,S,F,V", settings.ShowSummary)

        settings.MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.NetworkSE
        ' Under NetworkSE every panel letter but V is left out, although the panels are still
        ' switched on.
        Assert.Equal("V", settings.ShowSummary)
    End Sub

    <Fact>
    Public Sub CopyTakesEverySettingIncludingPasswordAndVuSource()
        Dim original As New Settings("studio:5000") With {.MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.PlayoutViaRES, .StationIdViaRes = 4,
                                                          .Username = "anna", .PasswordPlain = "secret", .UseCaptionOverride = True,
                                                          .CaptionOverride = "Main", .ShowClock = False, .ShowVuMeters = True}
        ' The source type is changed from its default so that the copy's value shows the nested
        ' audio monitor settings were carried over.
        original.AudioMonitorSettings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTCP

        Dim copy As New Settings(original)

        Assert.Equal("studio:5000", copy.ComputerAddress)
        Assert.Equal("anna, Station: 4", copy.DisplayId)
        Assert.Equal("secret", copy.PasswordPlain)
        ' With UseCaptionOverride set, SimpleCaption is the override text.
        Assert.Equal("Main", copy.SimpleCaption)
        Assert.False(copy.ShowClock)
        Assert.True(copy.ShowVuMeters)
        Assert.Equal(AudioMonitorSource.SourceTypeEnum.RemoteTCP, copy.AudioMonitorSettings.Source.SourceType)
        ' The copy has its own AudioMonitorSettings object, so changing one Settings' VU source
        ' leaves the other's alone.
        Assert.NotSame(original.AudioMonitorSettings, copy.AudioMonitorSettings)
    End Sub

    <Fact>
    Public Sub RememberedPasswordIsEncryptedAndComesBackOnlyWhenRemembered()
        Dim saved As New Settings With {.PasswordPlain = "secret"}
        ' RememberedPassword is the stored form of PasswordPlain and must differ from the plain
        ' text.
        Dim stored = saved.RememberedPassword
        Assert.NotEqual("secret", stored)

        ' A fresh Settings given only the stored form gets the plain password back, so decoding
        ' does not rely on the instance that encoded it.
        Dim loaded As New Settings With {.RememberedPassword = stored}
        Assert.Equal("secret", loaded.PasswordPlain)

        saved.RememberPassword = False
        ' Once RememberPassword is False, nothing is stored even though PasswordPlain still holds
        ' the password.
        Assert.Null(saved.RememberedPassword)
    End Sub

End Class

Public Class ProfileSettingsTests

    Private Shared Function NewProfileName() As String
        ' A fresh GUID in each name keeps tests from sharing or removing each other's profile
        ' folders.
        Return "Test" & Guid.NewGuid().ToString("N")
    End Function

    Private Shared Sub DeleteProfile(profileName As String)
        ' The profile's files live in the Myriad 6 local files directory for that name, which is
        ' deleted with everything in it.
        Dim folder = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6)
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub LoadingAProfileWithNoFileGivesOneLocalConnection()
        Dim profileName = NewProfileName()
        Try
            Dim profile As New PlayoutRemoteSettings()

            ' LoadProfile returns False when no settings file exists, yet still leaves the profile
            ' with its name and one connection to localhost.
            Assert.False(profile.LoadProfile(profileName, True))

            Assert.Equal("localhost", Assert.Single(profile.Connections).ComputerAddress)
            Assert.Equal(profileName, profile.ProfileName)
        Finally
            DeleteProfile(profileName)
        End Try
    End Sub

    <Fact>
    Public Sub SaveWritesEachConnectionTheLayoutAndTheUpdateSettings()
        Dim profileName = NewProfileName()
        Try
            Dim profile As New PlayoutRemoteSettings()
            ' Loading first gives the default localhost connection, so the saved file is expected
            ' to list two connections.
            profile.LoadProfile(profileName, True)
            profile.Connections.Add(New Settings("studio-b") With {.MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.MultiStation, .StationId = 2, .PasswordPlain = "secret"})
            profile.NumberRows = 2
            profile.NumberColumns = 3
            profile.SingleConnectionMode = False

            Assert.True(profile.SaveProfile())

            Dim root = XDocument.Load(profile.GetSettingsFilename()).Root
            Dim connections = root.Element("connections").Elements("connection").ToList()
            Assert.Equal({"localhost", "studio-b"}, connections.Select(Function(c) c.Element("address").Value))
            Assert.Equal("MultiStation", connections(1).Element("mode").Value)
            Assert.Equal("2", connections(1).Element("stationId").Value)
            ' The password element holds the stored form, and setting it as RememberedPassword on
            ' a new Settings must give back "secret".
            Assert.Equal("secret", New Settings With {.RememberedPassword = connections(1).Element("password").Value}.PasswordPlain)
            ' The VU meter settings are written as an audioMonitorSettings element in
            ' AudioMonitorSettings' own XML namespace.
            Assert.NotNull(connections(1).Element("vuMeters").Element(AudioMonitorSettings.XmlNamespace + "audioMonitorSettings"))
            Assert.Equal("2", root.Element("layout").Element("numberRows").Value)
            Assert.Equal("3", root.Element("layout").Element("numberColumns").Value)
            Assert.Equal("false", root.Element("startup").Element("singleConnectionMode").Value)
            ' Saving also writes update settings with IsEnabled true and marks them as configured.
            Assert.Contains("""IsEnabled"":true", root.Element("updates").Element("settings").Value)
            Assert.True(profile.Updates.IsSettingsConfigured)
        Finally
            DeleteProfile(profileName)
        End Try
    End Sub

End Class

Public Class CommandLineTests

    <Fact>
    Public Sub ProfileConnectAndModeAreReadFromTheWholeCommandLine()
        ' The quoted program path contains spaces and precedes the switches, so the switch values
        ' must be found in the whole line.
        Const commandLine As String = """C:\Program Files\Remote\PlayoutRemote6.exe"" DEBUG /Profile=Studio2 /Connect=COMMS@DBSERVER,60072,DB1:Full@localhost /Mode=MultiStation"

        ' Each value runs from after "=" up to the next space, so "/Profile=Studio2 " gives
        ' "Studio2"; a switch that is absent gives "".
        Assert.Equal("Studio2", ModGeneral.GetStringSection2(commandLine, "/Profile", "=", False, " ", True))
        Assert.Equal("COMMS@DBSERVER,60072,DB1:Full@localhost", ModGeneral.GetStringSection2(commandLine, "/Connect", "=", False, " ", True))
        Dim mode As Settings.MyriadPlayoutModeEnum
        Assert.True([Enum].TryParse(ModGeneral.GetStringSection2(commandLine, "/Mode", "=", False, " ", True), mode))
        Assert.Equal(Settings.MyriadPlayoutModeEnum.MultiStation, mode)
        Assert.Equal("", ModGeneral.GetStringSection2("PlayoutRemote6.exe DEBUG", "/Profile", "=", False, " ", True))
    End Sub

End Class
