' Runs the application-level WPF lifecycle for the remote playout client. Startup applies the dark
' theme and copies palette colours into resources, then sets library debug modes and stops if
' another instance is running. It then starts metrics, resolves a profile, loads it into Settings,
' and shows and starts MainWindow. Only after that does it create a one-shot 30-second timer and
' the updater. The timer sends settings statistics on first run and then hourly, runs a daily
' debug cleanup and re-arms itself. ShutdownApplication is guarded by _IsShutdown, so the Exit
' event and the updater's close request can both reach it while its work runs once.
Imports System.ComponentModel
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.Updates
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports NetSparkleUpdater.Interfaces
Imports System.Drawing
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Configurations
Imports Telerik.Windows.Controls
Imports Xceed.Wpf.Toolkit

Public Class Application

    ''' <summary>
    ''' Created with the class but only given its connection details in Application_Startup; the
    ''' statistics and updater handlers below send their events through it.
    ''' </summary>
    Public AppMetrics As New Metrics(Me, False)

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to whatever instance is assigned;
    ''' SetupUpdateHandler disposes and replaces it, and it stays Nothing when updates are disabled.
    ''' </summary>
    Friend WithEvents SparkleHandler As NetSparkleUpdater.SparkleUpdater

    ''' <summary>
    ''' Copies the current Office2019 palette into named application resources, so XAML that looks
    ''' them up by key follows the theme, and sets the default colours for media and log rows. It
    ''' reads whatever palette is current, so it must run after TelerikMethods.SetTheme, as in
    ''' Application_Startup.
    ''' </summary>
    Public Sub UpdateTheme()
        Select Case TelerikMethods.Current.Theme
            Case TelerikMethods.ThemeEnum.Light
                ' Only the light theme overrides AlternativeBackgroundColor, and this happens
                ' before the copies below, so the tab and row backgrounds derived from it pick up
                ' this grey.
                Telerik.Windows.Controls.Office2019Palette.Palette.AlternativeBackgroundColor = System.Windows.Media.Color.FromArgb(255, 227, 227, 227)
                Application.Current.Resources("MainWindowBackgroundDarkColor") = Office2019Palette.Palette.MainBackgroundColor
                Application.Current.Resources("MainWindowBackgroundDarkBrush") = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)

            Case TelerikMethods.ThemeEnum.Dark
                Application.Current.Resources("MainWindowBackgroundDarkColor") = Office2019Palette.Palette.MainBackgroundColor
                Application.Current.Resources("MainWindowBackgroundDarkBrush") = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)


            ' Other themes set no MainWindowBackgroundDark keys, leaving any earlier values in
            ' place.
            Case Else

        End Select

        Application.Current.Resources("MainWindowBackgroundColor") = Office2019Palette.Palette.MainBackgroundColor
        Application.Current.Resources("MainWindowForegroundColor") = Office2019Palette.Palette.MainForegroundColor
        Application.Current.Resources("MainWindowForegroundBrush") = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)

        ' The selected tab uses the alternative background; one brush instance is shared by
        ' several resource keys.
        Dim tabTextColour = Office2019Palette.Palette.MainForegroundColor
        Dim tabBackColour = Office2019Palette.Palette.AlternativeBackgroundColor
        Dim tabTabBackColorBrush = New SolidColorBrush(tabBackColour)

        ' Tab background colour when we have tabs
        Application.Current.Resources("MainWindowTabForegroundColor") = tabTextColour
        Application.Current.Resources("MainWindowTabForegroundBrush") = New SolidColorBrush(tabTextColour)
        Application.Current.Resources("MainWindowTabBackgroundColor") = tabBackColour
        Application.Current.Resources("MainWindowTabBackgroundBrush") = tabTabBackColorBrush

        ' There is theming issues with resourcing the tabcontrol canvas so we'll add in the content from the resources file
        Application.Current.Resources("TabStripHeaderSelectedColor") = tabBackColour
        Application.Current.Resources("TabStripHeaderSelectedBrush") = tabTabBackColorBrush
        Application.Current.Resources("TabStripHeaderFocusBrush") = tabTabBackColorBrush

        ' Tab background colour when not selected (no tabs)
        Dim colorTabStripHeader_FillColor = Office2019Palette.Palette.ReadOnlyBackgroundColor
        Dim brushTabStripHeader_Fill = New SolidColorBrush(colorTabStripHeader_FillColor)

        ' There is theming issues with resourcing the tabcontrol canvas so we'll add in the content from the resources file
        Application.Current.Resources("TabStripHeaderColor") = colorTabStripHeader_FillColor
        Application.Current.Resources("TabStripHeaderBrush") = brushTabStripHeader_Fill

        Dim tabHeadingBrush = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)
        ' There is theming issues with resourcing the tabcontrol canvas so we'll add in the content from the resources file
        Application.Current.Resources("TabStripTextColor") = Office2019Palette.Palette.MainForegroundColor
        Application.Current.Resources("TabStripTextBrush") = tabHeadingBrush

        ' Tab Keyboard focus colour
        Application.Current.Resources("TabStripKeyboardFocusBrush") = New SolidColorBrush(Office2019Palette.Palette.AccentBackgroundColor)


        ' LogItemViewModel copies the MediaItem defaults so both kinds of list rows match.
        MediaItem.DefaultBackColor = Telerik.Windows.Controls.Office2019Palette.Palette.AlternativeBackgroundColor
        MediaItem.DefaultTextColor = Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor
        LogItemViewModel.DefaultBackColor = MediaItem.DefaultBackColor
        LogItemViewModel.DefaultTextColor = MediaItem.DefaultTextColor

    End Sub

    ''' <summary>
    ''' Assigned in Application_Startup once the profile is loaded; SendApplicationMetricsStatistics
    ''' and SetupUpdateHandler dereference it, and both are reached only after that assignment.
    ''' </summary>
    Friend Property Settings As PlayoutRemoteSettings

    Private _ExitInProgress As Boolean

    ''' <summary>
    ''' Readable everywhere but settable only within this assembly;
    ''' SparkleHandler_CloseApplicationAsync sets it to True when the updater asks the app to close.
    ''' </summary>
    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            If Not _ExitInProgress.Equals(value) Then
                _ExitInProgress = value
            End If
        End Set
    End Property

    Private Const MYRIADPLAYOUTREMOTE6_APPINSIGHTS_CONNSTRING As String = "InstrumentationKey=<instrumentation-key>;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"
    Private Const PLAYOUTREMOTE6_RAYGUN_APIKEY = "<raygun-api-key>"

    ''' <summary>
    ''' ShutdownApplication may already have run from the updater's close path, so it is called here
    ''' only if it has not.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        EnterMethod2(, $"Exit Code: {e.ApplicationExitCode}")
        If Not _IsShutdown Then ShutdownApplication()
        ExitMethod2()
    End Sub

    Private _IsShutdown As Boolean

    ''' <summary>
    ''' Idempotent: the first call stops the periodic timer, saves user settings and clears
    ''' MainWindow; any later call returns True at once. Every path returns True.
    ''' </summary>
    Friend Function ShutdownApplication() As Boolean
        EnterMethod2()

        ' Setting the flag before any work means a second call made during shutdown also takes
        ' this early exit.
        If _IsShutdown Then ExitMethod2(, "Already shutdown") : Return True
        _IsShutdown = True

        ' Stopping the timer keeps statistics and cleanup from starting during teardown; it is
        ' Nothing if startup ended before creating it.
        If _AppTimer IsNot Nothing Then _AppTimer.Stop()

        Try
            My.Settings.Save()
        Catch ex As Exception
            ' ignore exceptions on app close, crashes are bad.
        End Try

        MainWindow = Nothing

        ExitMethod2()
        Return True
    End Function

    ''' <summary>
    ''' Nothing until the first statistics send, which the timer treats as the first run; afterwards
    ''' it measures time since the last send finished.
    ''' </summary>
    Private _TimeSinceLastStatisticsStopwatch As Stopwatch

    ''' <summary>
    ''' UTC date of the last debug cleanup; the default Date value means no cleanup has run.
    ''' </summary>
    Private _LastDebugCleanupDateUtc As Date

    Private WithEvents _AppTimer As Timers.Timer

    ''' <summary>
    ''' Sends one App.Settings event with string properties, starting from a copy of sharedProps,
    ''' and numeric metrics for connection count and grid size. The flag skips a call made while a
    ''' send is running. The stopwatch is stopped for the send and restarted afterwards, so the
    ''' hourly interval counts from the end of the last send.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        If _SendStatsInProgress Then Return
        _SendStatsInProgress = True

        If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then _TimeSinceLastStatisticsStopwatch.Stop()

        Dim vProps As New Dictionary(Of String, String)(sharedProps)
        Dim vMetrics As New Dictionary(Of String, Double)

        Dim remoteSettings = Me.Settings

        vProps("singleConnectionMode") = CStr(remoteSettings.SingleConnectionMode)
        vProps("numberConnections") = CStr(remoteSettings.Connections.Count)
        vMetrics("numberConnections") = remoteSettings.Connections.Count
        vMetrics("numberRows") = remoteSettings.NumberRows
        vMetrics("numberColumns") = remoteSettings.NumberColumns
        vProps("numberRows") = CStr(remoteSettings.NumberRows)
        vProps("numberColumns") = CStr(remoteSettings.NumberColumns)

        ' Display flags come only from the first connection and are omitted with no connections;
        ' with three connections, numberConnections is 3 but the show* values describe connection
        ' one.
        If remoteSettings.Connections.Count > 0 Then
            Dim connectionSettings = remoteSettings.Connections.First
            vProps("showFavourites") = CStr(connectionSettings.ShowFavourites)
            vProps("showSmartInfo") = CStr(connectionSettings.ShowSmartInfo)
            vProps("showMediaPlayers") = CStr(connectionSettings.ShowMediaPlayers)
            vProps("showMediaPlayerVolume") = CStr(connectionSettings.ShowMediaPlayerVolume)
            vProps("ShowLargeMediaPlayerVolume") = CStr(connectionSettings.ShowLargeMediaPlayerVolume)
            vProps("showLog") = CStr(connectionSettings.ShowLog)
            vProps("showDashboard") = CStr(connectionSettings.ShowDashboard)
            vProps("showClock") = CStr(connectionSettings.ShowClock)
            vProps("showVuMeters") = CStr(connectionSettings.ShowVuMeters)
        End If

        AppMetrics.TrackEvent("App.Settings", vProps, vMetrics)

        If _TimeSinceLastStatisticsStopwatch Is Nothing Then
            _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
        Else
            _TimeSinceLastStatisticsStopwatch.Restart()
        End If
        _SendStatsInProgress = False
    End Sub

    Private _SendStatsInProgress As Boolean = False
    ''' <summary>
    ''' Checked on each 30-second timer tick, so a periodic send happens on the first tick after an
    ''' hour has passed since the last send.
    ''' </summary>
    Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>
    ''' The synchronous and asynchronous preparing-to-exit events both record
    ''' ExitForAutomaticUpdate.
    ''' </summary>
    Private Sub SparkleHandler_PreparingToExit(sender As Object, e As CancelEventArgs) Handles SparkleHandler.PreparingToExit
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
    End Sub

    Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
        Await Task.CompletedTask
    End Function

    ''' <summary>
    ''' The order matters. The theme is set before any window exists, so the profile and main
    ''' windows are themed. A second instance exits with code 99 before metrics start. Settings must
    ''' be loaded before MainWindow, the timer and the updater use them.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Licenser.LicenseKey = "<xceed-license-key>"

        TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.Dark, My.Application.Resources.MergedDictionaries)

        UpdateTheme()

        InitDebug(Environment.GetCommandLineArgs.ToList)
        EnterMethod()

        Append("Setting library debug modes")
        Common6.CommonShared.SetDebugMode(___BRDebug.SharedConfig)
        Common6.UI.CommonUIShared.SetDebugMode(___BRDebug.SharedConfig)
        Directory6.DirectoryShared.SetDebugMode(___BRDebug.SharedConfig)
        MyriadMediaEngineCore6.UI.MediaEngCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
        MyriadDatabaseCore6.UI.DbCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
        MyriadPlayoutCore6.UI.PlayoutCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
        AudioMonitorCore6.AudioMonitorShared.SetDebugMode(___BRDebug.SharedConfig)

        If IsApplicationAlreadyRunning(False) Then
            Shutdown(99)
            Exit Sub
        End If

        AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(MYRIADPLAYOUTREMOTE6_APPINSIGHTS_CONNSTRING, PLAYOUTREMOTE6_RAYGUN_APIKEY, True))
        Metrics.SetRaygunUserId(My.Computer.Name)

        ' Upgrade brings in user settings saved by an earlier build; failures are ignored so
        ' startup continues with whatever settings exist.
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()

                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            Catch ex As Exception

            End Try
        End If

        ' Find the current profile to use
        Dim profileName As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        ' An empty result means no /Profile switch was given on the command line. With multiple
        ' profiles disabled, the fixed name Profile1 is used; otherwise the user chooses.
        If profileName = "" Then
            If Profiles.IsMultiProfilesEnabled = False Then
                profileName = "Profile1"
            Else
                Dim selectProfileParams = New SelectProfileParams With {
                    .SelectedProfileName = My.Settings.LastProfile
                }
                profileName = SelectProfileWindow.Show(ProfileDescription.LocationTypeFlags.Default, Nothing, selectProfileParams)

                ' The window's return value only signals whether a choice was made; an empty
                ' return exits with code 1. Otherwise the name used is read back from
                ' selectProfileParams.
                If profileName = "" Then
                    ExitMethod("No profile selected")
                    Shutdown(1)
                    Exit Sub
                Else
                    profileName = selectProfileParams.SelectedProfileName
                End If

            End If

        End If


        ' Stored so the selection window preselects this profile on the next start.
        My.Settings.LastProfile = profileName
        Try
            My.Settings.Save()
        Catch ex As Exception
            ' Ignore save errors as we can get flaky with the config file
        End Try

        ' Load the settings
        Dim remoteSettings = New PlayoutRemoteSettings()
        ' If the profile cannot be loaded, a default one is written. Its updates are marked
        ' unconfigured, which makes SetupUpdateHandler run its first-run track detection.
        If Not remoteSettings.LoadProfile(profileName, False) Then
            remoteSettings.SaveProfile()
            remoteSettings.Updates.IsSettingsConfigured = False
        End If
        Me.Settings = remoteSettings

        ' The window is shown before connections load, and connections are started only after
        ' loading and a 500 ms pause.
        Dim mainWin = New MainWindow
        MainWindow = mainWin
        mainWin.Show()

        Await mainWin.LoadConnectionsAsync()

        ' Delay startup to allow time for any monitors to load for startup
        Await Task.Delay(500)

        Await mainWin.StartConnectionsAsync(True)

        AppMetrics.ApplicationStartupFinished()

        ' The timer starts only once startup has finished, so the first statistics go out about 30
        ' seconds later. AutoReset is off and the handler restarts it, so ticks never overlap.
        _AppTimer = New Timers.Timer(30000) With {.AutoReset = False}
        _AppTimer.Start()

        SetupUpdateHandler()

        ExitMethod()

    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread because the timer has no synchronising object. Since the
    ''' restart comes after any awaited cleanup, the next tick is 30 seconds after this one
    ''' finishes.
    ''' </summary>
    Private Async Sub _AppTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _AppTimer.Elapsed

        Dim firstRun = _TimeSinceLastStatisticsStopwatch Is Nothing
        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            Dim sharedProps As New Dictionary(Of String, String)
            If firstRun Then
                sharedProps.Add("reason", "firstRun")
            Else
                sharedProps.Add("reason", "periodic")
            End If

            SendApplicationMetricsStatistics(sharedProps)
        End If

        'Periodic tasks
        Dim debugClean = DebugEnabled And (_LastDebugCleanupDateUtc = Nothing Or DateTime.UtcNow.Date > _LastDebugCleanupDateUtc)
        If debugClean AndAlso DateTime.UtcNow.Minute > 12 Then
            _LastDebugCleanupDateUtc = DateTime.UtcNow.Date
            Await CleanupAsync()
        End If

        _AppTimer.Start()

    End Sub

    ''' <summary>
    ''' Async Sub, so callers continue without waiting for the update check. It disposes any
    ''' previous updater so only one exists, and leaves none when updates are disabled. Errors
    ''' inside the Try go to ReportError.
    ''' </summary>
    Friend Async Sub SetupUpdateHandler()

        If SparkleHandler IsNot Nothing Then
            SparkleHandler.Dispose()
            SparkleHandler = Nothing
        End If

        Dim dbUpdateSettings = Settings.Updates
        If Not dbUpdateSettings.Settings.IsEnabled Then Exit Sub

        Try
            Dim updateServer = dbUpdateSettings.Settings.GetAppCastUrl(UpdateSettings.MyriadPlayoutRemote6AppGuid)

            ' Downloads are verified in strict DSA mode against the NetSparkle_DSA.pub key, and
            ' updater state is kept in the registry through SparkleBRRegistryConfiguration.
            SparkleHandler = New NetSparkleUpdater.SparkleUpdater(
                updateServer,
                New NetSparkleUpdater.SignatureVerifiers.DSAChecker(NetSparkleUpdater.Enums.SecurityMode.Strict, Nothing, "NetSparkle_DSA.pub")) With {
                    .Configuration = New SparkleBRRegistryConfiguration(Nothing)
            }

            ' Process "default icon" for app (typically whatever is set under Visual Studio Application Properties)
            Using appIcon As Icon = Icon.ExtractAssociatedIcon(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.FullyQualifiedName)
                Dim uiFactory = New NetSparkleUpdater.UI.WPF.UIFactory(NetSparkleUpdater.UI.WPF.IconUtilities.ToImageSource(appIcon))

                ' In the dark theme only, update windows are recoloured and brought forward;
                ' activation errors are ignored.
                If TelerikMethods.Current.IsDarkTheme Then
                    uiFactory.ProcessWindowAfterInit = Sub(win As System.Windows.Window, factory As NetSparkleUpdater.UI.WPF.UIFactory)
                                                           MediaEngCoreUIShared.SetWindowColors(win)
                                                           Try
                                                               win.Activate()
                                                               win.Focus()
                                                           Catch ex As Exception

                                                           End Try
                                                       End Sub
                End If
                SparkleHandler.UIFactory = uiFactory
            End Using

            SparkleHandler.ShowsUIOnMainThread = False
            SparkleHandler.SecurityProtocolType = SecurityProtocolType.Tls12

            ' First-run track detection builds the feed URL with alpha and beta included, so the
            ' running version can be found whatever track it is on, then resets both flags. If the
            ' check succeeds, checking is raised to at least Startup and the flags match the track
            ' found. A build found on beta gives IncludeBeta True and IncludeAlpha False. The
            ' profile is then saved and the URL rebuilt from the final flags.
            If Not dbUpdateSettings.IsSettingsConfigured Then

                ' Override the check
                dbUpdateSettings.Settings.IncludeAlpha = True
                dbUpdateSettings.Settings.IncludeBeta = True

                SparkleHandler.AppCastUrl = dbUpdateSettings.Settings.GetAppCastUrl(UpdateSettings.MyriadPlayoutRemote6AppGuid)

                dbUpdateSettings.Settings.IncludeAlpha = False
                dbUpdateSettings.Settings.IncludeBeta = False

                Dim checkResult = Await NetSparkleHelper.CheckForCurrentVersionTrackInAppCast(My.Application.Info.Version, SparkleHandler)
                If checkResult <> NetSparkleHelper.CheckTrackResultEnum.Error Then
                    If dbUpdateSettings.Settings.CheckFrequency < CheckFrequencyEnum.Startup Then dbUpdateSettings.Settings.CheckFrequency = CheckFrequencyEnum.Startup
                    dbUpdateSettings.Settings.IncludeAlpha = (checkResult = NetSparkleHelper.CheckTrackResultEnum.Alpha)
                    dbUpdateSettings.Settings.IncludeBeta = (checkResult = NetSparkleHelper.CheckTrackResultEnum.Beta)
                End If

                Settings.SaveProfile()
                SparkleHandler.AppCastUrl = dbUpdateSettings.Settings.GetAppCastUrl(UpdateSettings.MyriadPlayoutRemote6AppGuid)

            End If

            ' None does nothing, Startup makes one quiet check and shows the prompt only when an
            ' update is available, and any other setting starts a background loop at the
            ' configured interval.
            Select Case dbUpdateSettings.Settings.CheckFrequency
                Case CheckFrequencyEnum.None
                    'Do Nothing

                Case CheckFrequencyEnum.Startup
                    ' Check for updates
                    Dim updateInfo = Await SparkleHandler.CheckForUpdatesQuietly(False)
                    If updateInfo.Status = NetSparkleUpdater.Enums.UpdateStatus.UpdateAvailable Then
                        SparkleHandler.ShowUpdateNeededUI(False)
                    End If
                Case Else
                    SparkleHandler.StartLoop(True, True, dbUpdateSettings.Settings.GetCheckFrequencyInterval)
            End Select

        Catch ex As Exception
            ReportError(
                String.Format(Localisation.My.Resources.GeneralResources.CheckingTheUpdatesServerForAnyUpdatesForValueText,
                                              My.Application.Info.ProductName),
                                          ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores updater state under an AutoUpdate subkey of the shared HKCU key instead of the
    ''' default registry path; the reference assembly is passed through to the accessor.
    ''' </summary>
    Private Class SparkleBRRegistryConfiguration
        Inherits RegistryConfiguration

        Public Sub New(referenceAssembly As String)
            MyBase.New(New AssemblyReflectionAccessor(referenceAssembly))
        End Sub

        Public Overrides Function BuildRegistryPath() As String
            Return PlayoutRemoteSettings.SharedHkcuRegistryKey + "\AutoUpdate"
        End Function


    End Class

    ''' <summary>
    ''' Handles the updater's request to close. Closing the window runs on the UI thread, and errors
    ''' there are ignored so Shutdown is still reached. ShutdownApplication runs here first, so the
    ''' Exit event that follows finds _IsShutdown set and skips it.
    ''' </summary>
    Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync
        ExitInProgress = True
        Try
            DispatchService.Invoke(
                Sub()
                    MainWindow.Close()
                End Sub)
            ShutdownApplication()
        Catch ex As Exception

        End Try

        Await Dispatcher.InvokeAsync(
                Sub()
                    Shutdown()
                End Sub
            )

    End Function

End Class
