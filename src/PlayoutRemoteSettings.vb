Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

''' <summary>
''' Holds the Playout Remote settings for one profile: the grid layout, the startup mode, a list of
''' per-connection settings and the update-check settings. They are read from and written to an XML
''' file in the profile's local files directory. LoadProfile must run before SaveProfile, because
''' LoadProfile sets the file path that SaveProfile writes to.
''' </summary>
Public Class PlayoutRemoteSettings
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for the named property. The NumberRows, NumberColumns and
    ''' SingleConnectionMode setters call it only when their value actually changes.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Holds the name last given to LoadProfile, or "Profile1" when that name was null or empty.
    ''' The name selects the directory that holds the settings file.
    ''' </summary>
    Public ProfileName As String = "Profile1"

    ''' <summary>
    ''' Stays empty until LoadProfile works out the directory. While it is empty, SaveProfile
    ''' returns False without writing anything.
    ''' </summary>
    Private _SettingsFileName As String = ""

    ''' <summary>
    ''' The list reference is ReadOnly, so LoadProfile and callers change its contents in place with
    ''' Clear and Add instead of replacing the list.
    ''' </summary>
    Public ReadOnly Connections As New List(Of Connection.Settings)

    Private _Updates As MyriadUpdateSettings = New MyriadUpdateSettings

    ''' <summary>
    ''' One row, one column and single-connection mode apply until a loaded file holds other values.
    ''' </summary>
    Private _NumberRows As Integer = 1
    Private _NumberColumns As Integer = 1
    Private _SingleConnectionMode As Boolean = True

    ''' <summary>
    ''' Turns on update checks at launch, so a new instance has working update settings even when no
    ''' file is ever loaded. LoadProfile applies the same defaults when the file has no updates
    ''' settings.
    ''' </summary>
    Public Sub New()
        Updates.Settings.IsEnabled = True
        Updates.Settings.CheckFrequency = Common6.Updates.CheckFrequencyEnum.OnLaunch
    End Sub

    Public Function GetSettingsFilename() As String
        Return _SettingsFileName
    End Function

    ''' <summary>
    ''' Returns True only when a settings file was found and read. It returns False when the
    ''' directory cannot be created, when the file cannot be read, or when no file exists. When no
    ''' file exists, Connections still holds at least one localhost entry afterwards. Errors are
    ''' reported through ___BRDebug.ReportError, with silentMode passed on.
    ''' </summary>
    Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod("ProfileName:" & profileName)

        If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then
            profileName = "Profile1"
        End If
        Me.ProfileName = profileName

        ' Settings are read from and written to the Myriad6 directory for the profile, which is
        ' created here on first use.
        Dim dir As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6)
        Try
            If Directory.Exists(dir) = False Then
                ___BRDebug.Append("Creating " & dir)
                Directory.CreateDirectory(dir)
            End If
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, dir), ex, silentMode)
            ___BRDebug.ExitMethod()
            Return False
        End Try

        _SettingsFileName = Path.Combine(dir, "PlayoutRemoteSettings.xml")

        ' When a profile has no Myriad6 settings file yet, its Myriad5 file is copied across so
        ' the earlier settings carry over. A failed copy is ignored, and loading goes on as if no
        ' file existed.
        If System.IO.File.Exists(_SettingsFileName) = False Then
            Dim src As String = Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad5), "PlayoutRemoteSettings.xml")
            If ___BRGeneral.CheckFileExists(src) Then
                Try
                    System.IO.File.Copy(src, _SettingsFileName)
                Catch ex As Exception

                End Try
            End If
        End If

        If System.IO.File.Exists(_SettingsFileName) Then
            Dim doc As Xml.Linq.XDocument

            Try
                ' The file is opened read-only, with ReadWrite and Delete sharing, so loading
                ' still works while another process holds the file open for writing or deletion.
                Using s As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    doc = Xml.Linq.XDocument.Load(s)
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
                ___BRDebug.ExitMethod()
                Return False
            End Try

            If doc IsNot Nothing Then

                Dim x As Xml.Linq.XElement

                ' When the startup or layout element is missing, the current property values stay
                ' as they are. When only a child setting is missing, the default passed here is
                ' used instead (True, 1 and 1).
                x = doc.Root.Elements(XName.Get("startup", "")).FirstOrDefault()
                If x IsNot Nothing Then
                    Me.SingleConnectionMode = XmlFn.ReadSettingFromXml(Of Boolean)(x, "singleConnectionMode", True)
                End If

                x = doc.Root.Elements(XName.Get("layout", "")).FirstOrDefault()
                If x IsNot Nothing Then
                    Me.NumberRows = XmlFn.ReadSettingFromXml(Of Integer)(x, "numberRows", 1)
                    Me.NumberColumns = XmlFn.ReadSettingFromXml(Of Integer)(x, "numberColumns", 1)
                End If

                ' The list is cleared first, so the file's connections replace the current ones
                ' and loading twice does not duplicate entries.
                Me.Connections.Clear()

                Dim connectionElements As List(Of Xml.Linq.XElement) = doc.Root.Elements(XName.Get("connections", "")).Elements(XName.Get("connection", "")).ToList()
                If connectionElements IsNot Nothing Then
                    For Each e As Xml.Linq.XElement In connectionElements
                        Dim s As New Connection.Settings
                        With s
                            .ComputerAddress = XmlFn.ReadSettingFromXml(e, "address", "")

                            .MyriadPlayoutMode = XmlFn.ReadSettingFromXml(Of Connection.Settings.MyriadPlayoutModeEnum)(e, "mode", Connection.Settings.MyriadPlayoutModeEnum.SingleStation)

                            ' A stored Playout5ViaRES mode is changed to PlayoutViaRES as it is
                            ' read, so the next SaveProfile writes PlayoutViaRES.
                            If .MyriadPlayoutMode = Connection.Settings.MyriadPlayoutModeEnum.Playout5ViaRES Then
                                .MyriadPlayoutMode = Connection.Settings.MyriadPlayoutModeEnum.PlayoutViaRES
                            End If

                            .StationId = XmlFn.ReadSettingFromXml(Of Integer)(e, "stationId", 0)

                            .IsSplitStation = XmlFn.ReadSettingFromXml(Of Boolean)(e, "isSplitStation", False)
                            .SplitId = XmlFn.ReadSettingFromXml(Of Integer)(e, "splitId", 1)

                            .StationIdViaRes = XmlFn.ReadSettingFromXml(Of Integer)(e, "stationIdViaRes", 0)

                            .PlayoutEngineReference = XmlFn.ReadSettingFromXml(e, "playoutEngineReference", "")

                            .Username = XmlFn.ReadSettingFromXml(e, "username", "")

                            .RememberPassword = XmlFn.ReadSettingFromXml(Of Boolean)(e, "rememberPassword", True)
                            ' RememberPassword ends up True for every loaded connection, whatever
                            ' value the file holds.
                            .RememberPassword = True
                            .RememberedPassword = XmlFn.ReadSettingFromXml(e, "password", "")

                            ' In these modes, an address that contains a colon is passed to
                            ' ParseLine with ":" as the separator and index 0. The check is
                            ' IndexOf > 0, so an address that starts with a colon, such as
                            ' ":1234", is left unchanged.
                            Select Case .MyriadPlayoutMode
                                Case Connection.Settings.MyriadPlayoutModeEnum.Playout5ViaRES, Connection.Settings.MyriadPlayoutModeEnum.MultiStation, Connection.Settings.MyriadPlayoutModeEnum.SingleStationEngine, Connection.Settings.MyriadPlayoutModeEnum.MultiStationEngine, Connection.Settings.MyriadPlayoutModeEnum.SingleStation
                                    If .ComputerAddress.IndexOf(":", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                        .ComputerAddress = ParseLine(.ComputerAddress, 0, ":", 0, True, True)
                                    End If
                            End Select

                            .UseCaptionOverride = XmlFn.ReadSettingFromXml(Of Boolean)(e, "useCaptionOverride", False)
                            .CaptionOverride = XmlFn.ReadSettingFromXml(e, "captionOverride", "")

                            .ShowMediaPlayers = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showMediaPlayers", True)
                            .ShowMediaPlayerVolume = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showMediaPlayerVolume", True)
                            .ShowLargeMediaPlayerVolume = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showLargeMediaPlayerVolume", False)
                            .ShowDashboard = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showDashboard", True)
                            .ShowClock = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showClock", True)
                            .AllowLogEditsInCompactMode = XmlFn.ReadSettingFromXml(Of Boolean)(e, "allowLogEditsInCompactMode", False)
                            .ShowLog = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showLog", True)
                            .ShowSmartInfo = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showSmartInfo", False)
                            .ShowFavourites = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showFavourites", False)
                            .ShowVuMeters = XmlFn.ReadSettingFromXml(Of Boolean)(e, "showVuMeters", False)
                            .VuMetersEnabled = XmlFn.ReadSettingFromXml(Of Boolean)(e, "vuMetersEnabled", False)

                            ' The audio monitor settings are found by an element name qualified
                            ' with its namespace. If the connection has no vuMeters element,
                            ' AudioMonitorSettings keeps the values the new Settings object
                            ' started with.
                            Dim vuMetersElement As Xml.Linq.XElement = e.Elements(XName.Get("vuMeters", "")).FirstOrDefault()
                            If vuMetersElement IsNot Nothing Then
                                .AudioMonitorSettings.SetXml(vuMetersElement.Elements(XName.Get("audioMonitorSettings", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault())
                            End If

                        End With
                        Me.Connections.Add(s)

                    Next

                End If

                ' Makes sure a successful load leaves at least one connection, even when the file
                ' lists none.
                If Connections.Count = 0 Then
                    Connections.Add(New Connection.Settings("localhost"))
                End If

                'updates
                Dim updatesSettings As String = XmlFn.ReadSettingFromXml(doc, "./updates/settings", Nothing)
                ' The update settings are stored as JSON text inside the XML. In VB, the > ""
                ' comparison is False for both Nothing and an empty string, so only non-empty text
                ' is parsed. IsSettingsConfigured is set before the JSON is parsed, so it stays
                ' True even when parsing fails and the earlier Settings object is kept.
                If updatesSettings > "" Then
                    Updates.IsSettingsConfigured = True
                    Try
                        Updates.Settings = JsonConvert.DeserializeObject(Of Common6.Updates.UpdatesSettings)(updatesSettings)
                    Catch ex As Exception

                    End Try
                Else
                    Updates.Settings.IsEnabled = True
                    Updates.Settings.CheckFrequency = Common6.Updates.CheckFrequencyEnum.OnLaunch
                End If

                Dim result As Boolean = True
                ___BRDebug.ExitMethod("result:" & result.ToString)
                Return result

            End If

        End If

        ' This path runs when no settings file exists. It still seeds a localhost connection, so
        ' callers always have at least one connection to show.
        If Me.Connections.Count = 0 Then
            Me.Connections.Add(New Connection.Settings("localhost"))
        End If

        ___BRDebug.ExitMethod("no settings found")
        Return False

    End Function

    ''' <summary>
    ''' Writes the current state to the file chosen by LoadProfile and returns True when the write
    ''' succeeds. It loads the existing XML first and rewrites only the startup, layout, connections
    ''' and updates elements, so any other elements already in the file survive a save.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        ___BRDebug.EnterMethod()

        If _SettingsFileName = "" Then Return False

        Dim doc As Xml.Linq.XDocument = Nothing

        If System.IO.File.Exists(_SettingsFileName) Then
            Try
                Using s As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    doc = Xml.Linq.XDocument.Load(s)
                End Using
            Catch ex As Exception

            End Try
        End If

        ' When the file is missing or cannot be read, a new document with a playoutRemoteSettings
        ' root is used instead.
        If doc Is Nothing Then
            doc = New Xml.Linq.XDocument
            doc.Add(New Xml.Linq.XElement(XName.Get("playoutRemoteSettings"), ""))
        End If

        Dim rootElement As Xml.Linq.XElement = doc.Root

        Dim startupElement As Xml.Linq.XElement = XmlFn.GetOrCreateElement(rootElement, "startup")
        ' Each section is emptied before it is refilled, so values left from an earlier save do
        ' not linger next to the new ones. The same pattern is used for the layout, connections
        ' and updates sections.
        startupElement.RemoveAll()
        startupElement.Add(XmlFn.ToXElement(Me.SingleConnectionMode, "singleConnectionMode"))

        Dim e As Xml.Linq.XElement = XmlFn.GetOrCreateElement(rootElement, "layout")
        e.RemoveAll()
        e.Add(XmlFn.ToXElement(Me.NumberRows, "numberRows"))
        e.Add(XmlFn.ToXElement(Me.NumberColumns, "numberColumns"))

        Dim connectionsElement As Xml.Linq.XElement = XmlFn.GetOrCreateElement(rootElement, "connections")
        connectionsElement.RemoveAll()

        ' Each connection becomes one connection element whose child names match the ones
        ' LoadProfile reads, so a save followed by a load round-trips the values. The element
        ' order differs from the read order, but lookup is by name, so the order does not matter.
        ' The audio monitor settings are wrapped in a vuMeters element.
        For Each i As Xml.Linq.XElement In (From c As Connection.Settings In Me.Connections Select New Xml.Linq.XElement(XName.Get("connection"), XmlFn.ToXElement(c.ComputerAddress, "address"), XmlFn.ToXElement(CType(c.MyriadPlayoutMode, [Enum]), "mode"), XmlFn.ToXElement(c.StationId, "stationId"), XmlFn.ToXElement(c.IsSplitStation, "isSplitStation"), XmlFn.ToXElement(c.StationIdViaRes, "stationIdViaRes"), XmlFn.ToXElement(c.PlayoutEngineReference, "playoutEngineReference"), XmlFn.ToXElement(c.SplitId, "splitId"), XmlFn.ToXElement(c.Username, "username"), XmlFn.ToXElement(c.RememberPassword, "rememberPassword"), XmlFn.ToXElement(c.RememberedPassword, "password"), XmlFn.ToXElement(c.UseCaptionOverride, "useCaptionOverride"), XmlFn.ToXElement(c.CaptionOverride, "captionOverride"), XmlFn.ToXElement(c.ShowMediaPlayers, "showMediaPlayers"), XmlFn.ToXElement(c.ShowMediaPlayerVolume, "showMediaPlayerVolume"), XmlFn.ToXElement(c.ShowLargeMediaPlayerVolume, "showLargeMediaPlayerVolume"), XmlFn.ToXElement(c.ShowDashboard, "showDashboard"), XmlFn.ToXElement(c.ShowClock, "showClock"), XmlFn.ToXElement(c.AllowLogEditsInCompactMode, "allowLogEditsInCompactMode"), XmlFn.ToXElement(c.ShowLog, "showLog"), XmlFn.ToXElement(c.ShowSmartInfo, "showSmartInfo"), XmlFn.ToXElement(c.ShowFavourites, "showFavourites"), XmlFn.ToXElement(c.ShowVuMeters, "showVuMeters"), XmlFn.ToXElement(c.VuMetersEnabled, "vuMetersEnabled"), New Xml.Linq.XElement(XName.Get("vuMeters"), c.AudioMonitorSettings.GetXml(False)))).ToList()
            connectionsElement.Add(i)
        Next

        If Me.Updates IsNot Nothing Then
            Dim updatesElement As Xml.Linq.XElement = XmlFn.GetOrCreateElement(rootElement, "updates")
            updatesElement.RemoveAll()

            ' IgnoreAndPopulate leaves out properties that hold their default values. When the
            ' JSON is read back, those properties keep whatever values a new UpdatesSettings
            ' object starts with.
            Dim settings As String = JsonConvert.SerializeObject(Me.Updates.Settings, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
            updatesElement.Add(XmlFn.ToXElementCData(settings, XName.Get("settings")))

        End If

        Try
            ' IsSettingsConfigured is set only after the write succeeds. A failed write is always
            ' reported with silentMode False, so the error is not hidden from the user.
            rootElement.Save(_SettingsFileName)
            Me.Updates.IsSettingsConfigured = True
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
            ___BRDebug.ExitMethod("Failed")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the same MyriadUpdateSettings object for the whole life of this instance.
    ''' LoadProfile replaces its Settings property, not the object itself.
    ''' </summary>
    Public ReadOnly Property Updates As MyriadUpdateSettings
        Get
            Return _Updates
        End Get
    End Property

    ''' <summary>
    ''' Like the other two setters, this one compares before it assigns. LoadProfile goes through
    ''' these setters, so loading raises PropertyChanged only for values that differ from the
    ''' current ones.
    ''' </summary>
    Public Property NumberRows As Integer
        Get
            Return _NumberRows
        End Get
        Set(value As Integer)
            If _NumberRows.Equals(value) = False Then
                _NumberRows = value
                NotifyPropertyChanged(NameOf(NumberRows))
            End If
        End Set
    End Property

    Public Property NumberColumns As Integer
        Get
            Return _NumberColumns
        End Get
        Set(value As Integer)
            If _NumberColumns.Equals(value) = False Then
                _NumberColumns = value
                NotifyPropertyChanged(NameOf(NumberColumns))
            End If
        End Set
    End Property

    Public Property SingleConnectionMode As Boolean
        Get
            Return _SingleConnectionMode
        End Get
        Set(value As Boolean)
            If _SingleConnectionMode.Equals(value) = False Then
                _SingleConnectionMode = value
                NotifyPropertyChanged(NameOf(SingleConnectionMode))
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is a fixed registry subkey path; unlike the settings file, it does not depend on
    ''' ProfileName.
    ''' </summary>
    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\PlayoutRemote"

End Class
