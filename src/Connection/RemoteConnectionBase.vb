' Holds the shared state and commands of a remote station connection as a bindable view model, and
' leaves the actual connecting, closing and station queries to subclasses through MustOverride
' members. Display flags raise PropertyChanged and copy their value into Settings, and several
' also call a subclass hook. Starting can run an audio monitor startup alongside the subclass
' start work, and raises ConnectionStarted only when that work succeeds. Closing shuts the monitor
' down before the subclass close work and then raises ConnectionClosed. The volume commands act on
' the players of MediaPlayersViewModel, which is rebuilt whenever MediaPlayers is replaced.
Imports System.ComponentModel
Imports Prism.Commands
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI

Namespace Connection
Public MustInherit Class RemoteConnectionBase
    Implements INotifyPropertyChanged


    ' Containers
    Private _Settings As Settings
    ''' <summary>
    ''' Unlike the other properties, assigning Settings raises no PropertyChanged. Most flag setters
    ''' and StartConnectionAsync dereference it, so it must be set, here or through the constructor,
    ''' before they run.
    ''' </summary>
    Public Property Settings() As Settings
        Get
            Return _Settings
        End Get
        Set(value As Settings)
            _Settings = value
        End Set
    End Property

    ''' <summary>
    ''' Displayable caption for this remote
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            ' With no settings the caption is an empty string rather than an error, which covers
            ' objects built with the parameterless constructor.
            If Settings Is Nothing Then
                Return ""
            ElseIf Settings.UseCaptionOverride Then
                Return Settings.CaptionOverride
            Else
                ' Caption is recomputed on every read, and nothing in this class raises
                ' PropertyChanged for it. The station name falls back to the localised unknown
                ' text while RemoteStationInformation is Nothing.
                Dim ip As String = ModGeneral.ParseLine(Settings.ComputerAddress, 0, ":", 0)
                Dim stationName As String = If(RemoteStationInformation?.StationName, Localisation.My.Resources.GeneralResources.UnknownText)
                Return String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.ItemOnValueText, stationName, ip)
            End If
        End Get
    End Property

    ' Mode
    Private _ShowClock As Boolean
    Public Property ShowClock() As Boolean
        Get
            Return _ShowClock
        End Get
        Set(value As Boolean)
            ' The mode flags share one pattern. An unchanged value does nothing; otherwise the
            ' field is stored, bindings are notified, and then the value is copied into Settings.
            ' If Settings is Nothing, that last step throws after the notification has already
            ' gone out.
            If Not _ShowClock.Equals(value) Then
                _ShowClock = value
                NotifyPropertyChanged("ShowClock")

                Settings.ShowClock = value
            End If
        End Set
    End Property

    Private _AllowLogEditsInCompactMode As Boolean
    Public Property AllowLogEditsInCompactMode() As Boolean
        Get
            Return _AllowLogEditsInCompactMode
        End Get
        Set(value As Boolean)
            If Not _AllowLogEditsInCompactMode.Equals(value) Then
                _AllowLogEditsInCompactMode = value
                NotifyPropertyChanged("AllowLogEditsInCompactMode")

                Settings.AllowLogEditsInCompactMode = value
            End If
        End Set
    End Property

    Private _SmartInfo As MyriadDatabaseCore6.SmartInfo.SmartInfoItem
    Public Property SmartInfo() As MyriadDatabaseCore6.SmartInfo.SmartInfoItem
        Get
            Return _SmartInfo
        End Get
        Set(value As MyriadDatabaseCore6.SmartInfo.SmartInfoItem)
            ' Reference-typed properties compare with Equals but also pass when the current value
            ' is Nothing, so assigning Nothing over Nothing raises PropertyChanged again each
            ' time.
            If _SmartInfo Is Nothing OrElse Not _SmartInfo.Equals(value) Then
                _SmartInfo = value
                NotifyPropertyChanged("SmartInfo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ShowSmartInfo and ShowFavourites start True while the other flags start False. Their
    ''' starting values are not read from Settings here.
    ''' </summary>
    Private _ShowSmartInfo As Boolean = True
    Public Property ShowSmartInfo() As Boolean
        Get
            Return _ShowSmartInfo
        End Get
        Set(value As Boolean)
            If Not _ShowSmartInfo.Equals(value) Then
                _ShowSmartInfo = value
                NotifyPropertyChanged("ShowSmartInfo")

                Settings.ShowSmartInfo = value
            End If
        End Set
    End Property

    Private _ShowFavourites As Boolean = True
    Public Property ShowFavourites() As Boolean
        Get
            Return _ShowFavourites
        End Get
        Set(value As Boolean)
            If Not _ShowFavourites.Equals(value) Then
                _ShowFavourites = value
                NotifyPropertyChanged("ShowFavourites")

                Settings.ShowFavourites = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This field is Protected, so a subclass can write it directly, which skips the
    ''' PropertyChanged that the setter raises.
    ''' </summary>
    Protected _RemoteFavouritesModel As RemoteFavouritesModel
    Public Property RemoteFavouritesModel() As RemoteFavouritesModel
        Get
            Return _RemoteFavouritesModel
        End Get
        Set(value As RemoteFavouritesModel)
            If _RemoteFavouritesModel Is Nothing OrElse Not _RemoteFavouritesModel.Equals(value) Then
                _RemoteFavouritesModel = value
                NotifyPropertyChanged("RemoteFavouritesModel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initialised to a fresh instance, so the getter returns an object before anything is
    ''' assigned; the tile preferences below work the same way.
    ''' </summary>
    Private _PlayerPreference As New MyriadDatabaseCore6.PlayerPreferences()
    Public Property PlayerPreference() As MyriadDatabaseCore6.PlayerPreferences
        Get
            Return _PlayerPreference
        End Get
        Set(value As MyriadDatabaseCore6.PlayerPreferences)
            If _PlayerPreference Is Nothing OrElse Not _PlayerPreference.Equals(value) Then
                _PlayerPreference = value
                NotifyPropertyChanged(NameOf(PlayerPreference))
            End If
        End Set
    End Property

    Private _FavouritesTilePreferences As New MyriadPlayoutCore6.FavouritesTilePreferences()
    Public Property FavouritesTilePreferences() As MyriadPlayoutCore6.FavouritesTilePreferences
        Get
            Return _FavouritesTilePreferences
        End Get
        Set(value As MyriadPlayoutCore6.FavouritesTilePreferences)
            If _FavouritesTilePreferences Is Nothing OrElse Not _FavouritesTilePreferences.Equals(value) Then
                _FavouritesTilePreferences = value
                NotifyPropertyChanged(NameOf(FavouritesTilePreferences))
            End If
        End Set
    End Property

    Private _ShowLog As Boolean
    Public Property ShowLog() As Boolean
        Get
            Return _ShowLog
        End Get
        Set(value As Boolean)
            ' ShowLog and ShowDashboard notify bindings first, then call the subclass hook, then
            ' write Settings. A hook that reads the property therefore already sees the new value.
            If Not _ShowLog.Equals(value) Then
                _ShowLog = value
                NotifyPropertyChanged("ShowLog")
                ShowLogChanged(_ShowLog)

                Settings.ShowLog = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Called only from the ShowLog setter, and only when the value really changes.
    ''' </summary>
    Protected MustOverride Sub ShowLogChanged(newValue As Boolean)

    Private _ShowDashboard As Boolean
    Public Property ShowDashboard() As Boolean
        Get
            Return _ShowDashboard
        End Get
        Set(value As Boolean)
            If Not _ShowDashboard.Equals(value) Then
                _ShowDashboard = value
                NotifyPropertyChanged("ShowDashboard")
                ShowDashboardChanged(_ShowDashboard)

                Settings.ShowDashboard = value
            End If
        End Set
    End Property
    Protected MustOverride Sub ShowDashboardChanged(newValue As Boolean)

    ''' <summary>
    ''' Created once with the object and exposed read-only, so the same instance lasts as long as
    ''' the connection object.
    ''' </summary>
    Private WithEvents _RemoteQae As New MyriadPlayoutCore6.Connections.SignalR.RemoteQae()
    Public ReadOnly Property RemoteQae As MyriadPlayoutCore6.Connections.SignalR.RemoteQae
        Get
            Return _RemoteQae
        End Get
    End Property

    Private _IsQaeAutoFadeMode As Boolean
    Public Property IsQaeAutoFadeMode() As Boolean
        Get
            Return _IsQaeAutoFadeMode
        End Get
        Set(newValue As Boolean)
            If Not _IsQaeAutoFadeMode.Equals(newValue) Then
                _IsQaeAutoFadeMode = newValue
                NotifyPropertyChanged(NameOf(IsQaeAutoFadeMode))
            End If
        End Set
    End Property

    Private _IsQaeLiveMode As Boolean
    Public Property IsQaeLiveMode() As Boolean
        Get
            Return _IsQaeLiveMode
        End Get
        Set(newValue As Boolean)
            If Not _IsQaeLiveMode.Equals(newValue) Then
                _IsQaeLiveMode = newValue
                NotifyPropertyChanged(NameOf(IsQaeLiveMode))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both delegates are MustOverride members, so the subclass decides when the command may run.
    ''' Nothing in this class raises its CanExecuteChanged.
    ''' </summary>
    Private _QaeGoCommand As New DelegateCommand(AddressOf QaeGo, AddressOf CanQaeGo)
    Public ReadOnly Property QaeGoCommand() As DelegateCommand
        Get
            Return _QaeGoCommand
        End Get
    End Property
    Protected MustOverride Function CanQaeGo() As Boolean
    Protected MustOverride Sub QaeGo()

    ' Audio monitor
    Private _ShowVuMeters As Boolean
    ''' <summary>
    ''' ShowVuMeters only raises PropertyChanged and is not copied into Settings; starting a
    ''' connection reads Settings.VuMetersEnabled instead.
    ''' </summary>
    Public Property ShowVuMeters() As Boolean
        Get
            Return _ShowVuMeters
        End Get
        Set(value As Boolean)
            If Not _ShowVuMeters.Equals(value) Then
                _ShowVuMeters = value
                NotifyPropertyChanged("ShowVuMeters")
            End If
        End Set
    End Property

    Private _AudioMonitor As AudioMonitorCore6.AudioMonitorBase
    Public Property AudioMonitor() As AudioMonitorCore6.AudioMonitorBase
        Get
            Return _AudioMonitor
        End Get
        Set(value As AudioMonitorCore6.AudioMonitorBase)
            If _AudioMonitor Is Nothing OrElse Not _AudioMonitor.Equals(value) Then
                _AudioMonitor = value
                NotifyPropertyChanged("AudioMonitor")
            End If
        End Set
    End Property

    ' Media players
    Private _ShowMediaPlayers As Boolean
    Public Property ShowMediaPlayers() As Boolean
        Get
            Return _ShowMediaPlayers
        End Get
        Set(value As Boolean)
            ' Here the subclass hook and the Settings write come before the notifications.
            ' MediaPlayersAllowed is raised too, so bindings re-read that abstract property
            ' whenever this flag changes.
            If Not _ShowMediaPlayers.Equals(value) Then
                _ShowMediaPlayers = value
                ShowMediaPlayersChanged(_ShowMediaPlayers)

                Settings.ShowMediaPlayers = value
                NotifyPropertyChanged(NameOf(ShowMediaPlayers))
                NotifyPropertyChanged(NameOf(MediaPlayersAllowed))
            End If
        End Set
    End Property
    Protected MustOverride Sub ShowMediaPlayersChanged(newValue As Boolean)

    Private _MediaPlayers As New MyriadMediaEngineCore6.MediaPlayers()
    Public Property MediaPlayers() As MyriadMediaEngineCore6.MediaPlayers
        Get
            Return _MediaPlayers
        End Get

        Set(value As MyriadMediaEngineCore6.MediaPlayers)
            ' The view model is rebuilt before MediaPlayers is announced, so a listener reacting
            ' to that notification already finds the matching player view models.
            If _MediaPlayers Is Nothing OrElse Not _MediaPlayers.Equals(value) Then
                _MediaPlayers = value

                InitialiseMediaPlayersViewModel()

                NotifyPropertyChanged(NameOf(MediaPlayers))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Builds a new view model each time rather than editing the old one, with one
    ''' MediaPlayerViewModel per engine player taken from a ToList snapshot of the Players values.
    ''' When MediaPlayers is Nothing, the result has no players, which disables the volume and
    ''' ducking commands.
    ''' </summary>
    Friend Sub InitialiseMediaPlayersViewModel()
        Dim viewModel As New MediaPlayersViewModel()
        If _MediaPlayers IsNot Nothing Then
            For Each mediaPlayer As MyriadMediaEngineCore6.MediaPlayerBase In _MediaPlayers.Players.Values.ToList()
                viewModel.Players.Add(New MediaPlayerViewModel(mediaPlayer, Nothing))
            Next
        End If
        Me.MediaPlayersViewModel = viewModel
    End Sub

    Private _MediaPlayersViewModel As MediaPlayersViewModel
    Public Property MediaPlayersViewModel() As MediaPlayersViewModel
        Get
            Return _MediaPlayersViewModel
        End Get
        Set(value As MediaPlayersViewModel)
            ' The CanExecute of all three commands reads this view model's player count, so they
            ' are told to re-query whenever it is replaced.
            If _MediaPlayersViewModel Is Nothing OrElse Not _MediaPlayersViewModel.Equals(value) Then
                _MediaPlayersViewModel = value
                NotifyPropertyChanged(NameOf(MediaPlayersViewModel))

                IncreaseVolumeCommand.RaiseCanExecuteChanged()
                DecreaseVolumeCommand.RaiseCanExecuteChanged()
                ToggleDuckingCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ' SignalR connection
    Private _ToggleConnectCommand As New DelegateCommand(AddressOf ExecuteToggleConnect)
    Public ReadOnly Property ToggleConnectCommand() As DelegateCommand
        Get
            Return _ToggleConnectCommand
        End Get
    End Property
    ''' <summary>
    ''' ConnectionState is an enum tested as a Boolean. Any state whose underlying value is nonzero
    ''' runs CloseCommand, and zero runs ConnectCommand.
    ''' </summary>
    Protected Sub ExecuteToggleConnect()
        If ConnectionState Then
            CloseCommand.Execute()
        Else
            ConnectCommand.Execute()
        End If
    End Sub

    Private _ConnectCommand As New DelegateCommand(AddressOf StartConnection, AddressOf CanConnect)
    Public ReadOnly Property ConnectCommand() As DelegateCommand
        Get
            Return _ConnectCommand
        End Get
    End Property
    ''' <summary>
    ''' Connecting is offered only from the Disconnected state; every other state disables this
    ''' command.
    ''' </summary>
    Private Function CanConnect() As Boolean
        Return ConnectionState = MyriadCore6.Connections.Responses.ConnectionStateEnum.Disconnected
    End Function

    ''' <summary>
    ''' The command returns before the connection has finished starting. A failure is reported
    ''' when the start ends.
    ''' </summary>
    Friend Async Sub StartConnection()
        Try
            ' The connect command always starts in non-silent mode; silent mode comes only from
            ' other callers of StartConnectionAsync.
            Await StartConnectionAsync(False)
        Catch ex As Exception
            ReportError("starting the connection", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Raised at the end of StartConnectionAsync, and only after the subclass start work returned
    ''' True.
    ''' </summary>
    Public Event ConnectionStarted(sender As RemoteConnectionBase, e As EventArgs)

    ''' <summary>
    ''' Raised at the end of CloseConnectionAsync once the subclass close work has completed,
    ''' whether or not an audio monitor was running.
    ''' </summary>
    Public Event ConnectionClosed(sender As RemoteConnectionBase, e As EventArgs)

    Private _CloseCommand As New DelegateCommand(AddressOf CloseConnectionAsync, AddressOf CanCloseConnection)
    Public ReadOnly Property CloseCommand() As DelegateCommand
        Get
            Return _CloseCommand
        End Get
    End Property
    ''' <summary>
    ''' Uses the same enum-as-Boolean test as ExecuteToggleConnect, so closing is enabled for any
    ''' nonzero state.
    ''' </summary>
    Private Function CanCloseConnection() As Boolean
        Return ConnectionState
    End Function

    ' Volume nudge
    Protected Const VOLUME_NUDGE_PERCENT As Double = 20
    ''' <summary>
    ''' Each nudge moves the volume by 20 percentage points. Playing players fade over 150
    ''' milliseconds (the TimeSpan arguments are days, hours, minutes, seconds, milliseconds)
    ''' instead of jumping.
    ''' </summary>
    Protected VolumeNudgeDuration As New TimeSpan(0, 0, 0, 0, 150)

    Private _IncreaseVolumeCommand As New DelegateCommand(AddressOf IncreaseVolume, AddressOf CanIncreaseVolume)
    Public ReadOnly Property IncreaseVolumeCommand() As DelegateCommand
        Get
            Return _IncreaseVolumeCommand
        End Get
    End Property
    ''' <summary>
    ''' Requires a view model with at least one player, because IncreaseVolume and DecreaseVolume
    ''' iterate Players without their own null check.
    ''' </summary>
    Private Function CanIncreaseVolume() As Boolean
        Return MediaPlayersViewModel?.Players IsNot Nothing AndAlso MediaPlayersViewModel.Players.Count > 0
    End Function
    ''' <summary>
    ''' Each player that is not fading out to close is raised on its own, so players keep their gap
    ''' until the top one reaches the limit. At 70 and 90, one press gives 90 and 100 (90 + 20 is
    ''' bounded by ToRange to 0–100), and a player already at 100 is left untouched. Players without
    ''' content are raised too. Fades are started without being awaited, so all players begin
    ''' together.
    ''' </summary>
    Private Sub IncreaseVolume()
        For Each mediaPlayerVM In MediaPlayersViewModel.Players
            Dim mediaPlayer As MyriadMediaEngineCore6.MediaPlayerBase = mediaPlayerVM.MediaPlayer
            If Not mediaPlayer.IsFadeOutClosing Then
                Dim newVolume As Double = ToRange(mediaPlayer.CurrentVolume + VOLUME_NUDGE_PERCENT, 0.0, 100.0)
                If Not newVolume.Equals(mediaPlayer.CurrentVolume) Then
                    If mediaPlayer.State.IsPlaying Then
                        ' The fade starts from the current play position so it applies to the
                        ' audio now playing; a stopped player simply takes the new value at once.
                        mediaPlayer.FadeToAsync(mediaPlayer.State.PlayedTimeActual, VolumeNudgeDuration, newVolume)
                    Else
                        mediaPlayer.CurrentVolume = newVolume
                    End If
                End If
            End If
        Next
    End Sub

    Private _DecreaseVolumeCommand As New DelegateCommand(AddressOf DecreaseVolume, AddressOf CanDecreaseVolume)
    Public ReadOnly Property DecreaseVolumeCommand() As DelegateCommand
        Get
            Return _DecreaseVolumeCommand
        End Get
    End Property
    Private Function CanDecreaseVolume() As Boolean
        Return MediaPlayersViewModel?.Players IsNot Nothing AndAlso MediaPlayersViewModel.Players.Count > 0
    End Function
    ''' <summary>
    ''' Unlike increase, decrease first brings every player down to the quietest counted level, and
    ''' only then steps them all down together. For example, counted players at 60 and 40 give
    ''' minVolume 40; the 60 player differs, so the target is 40 and only that player moves. On the
    ''' next press both sit at 40, so the target becomes 20.
    ''' </summary>
    Private Sub DecreaseVolume()
        ' Find the minimum volume to decrease by
        Dim newVolumePercent As Single
        Dim minVolume As Single = 100
        For Each mediaPlayerVM In MediaPlayersViewModel.Players
            With mediaPlayerVM.MediaPlayer
                ' Only players that have content and are not fade-out closing count toward the
                ' minimum. Empty players are ignored here but are still lowered in the second loop
                ' if they sit above the target.
                If .State.HasContent And Not .IsFadeOutClosing Then
                    If .CurrentVolume < minVolume Then
                        minVolume = .CurrentVolume
                    End If
                End If
            End With
        Next

        ' If any counted player sits above the minimum, this press only aligns levels. If no
        ' player has content, minVolume stays at 100 and this branch sets every non-closing player
        ' above 80 to 80.
        If MediaPlayersViewModel.Players.Where(Function(p) (p.MediaPlayer.State.HasContent AndAlso Not p.MediaPlayer.IsFadeOutClosing) And Not p.MediaPlayer.CurrentVolume.Equals(minVolume)).Count > 0 Then
            newVolumePercent = minVolume
        Else
            newVolumePercent = ToRange(minVolume - VOLUME_NUDGE_PERCENT, 0.0, 100.0)
        End If

        ' Set that new volume percent. A decrease never raises a player.
        For Each mediaPlayerVM In MediaPlayersViewModel.Players
            With mediaPlayerVM.MediaPlayer
                If Not .IsFadeOutClosing Then
                    ' Players already at or below the target are skipped, and players that are
                    ' fade-out closing are never touched.
                    If newVolumePercent < .CurrentVolume Then
                        If .State.IsPlaying Then
                            .FadeToAsync(.State.PlayedTimeActual, VolumeNudgeDuration, newVolumePercent)
                        Else
                            .CurrentVolume = newVolumePercent
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' A plain flag with change notification; nothing else in this class reads or sets it.
    ''' </summary>
    Private _IsDuckingActive As Boolean
    Public Property IsDuckingActive() As Boolean
        Get
            Return _IsDuckingActive
        End Get
        Set(value As Boolean)
            If Not _IsDuckingActive.Equals(value) Then
                _IsDuckingActive = value
                NotifyPropertyChanged(NameOf(IsDuckingActive))
            End If
        End Set
    End Property

    Private _ToggleDuckingCommand As New DelegateCommand(AddressOf ToggleDucking, AddressOf CanToggleDucking)
    Public ReadOnly Property ToggleDuckingCommand() As DelegateCommand
        Get
            Return _ToggleDuckingCommand
        End Get
    End Property
    ''' <summary>
    ''' Ducking is offered only on Playout6Connection instances with at least one player, so other
    ''' subclasses always see it disabled.
    ''' </summary>
    Private Function CanToggleDucking() As Boolean
        Return TypeOf Me Is Playout6Connection AndAlso MediaPlayersViewModel?.Players IsNot Nothing AndAlso MediaPlayersViewModel.Players.Count > 0
    End Function
    Protected MustOverride Sub ToggleDucking()

    ''' <summary>
    ''' The subclass's own start work; its Boolean result decides whether the start counts as
    ''' successful.
    ''' </summary>
    Protected MustOverride Function DoStartConnectionWorkAsync(silentMode As Boolean) As Task(Of Boolean)
    ''' <summary>
    ''' The audio monitor starts on a worker task after 500 ms, in parallel with the subclass
    ''' connection work. ConnectionStarted is raised and True returned only after both finish and
    ''' DoStartConnectionWorkAsync succeeded. Settings must be set before this is called.
    ''' </summary>
    Friend Async Function StartConnectionAsync(silentMode As Boolean) As Task(Of Boolean)
        Dim tasks As New List(Of Task)()

        ' Audio monitor
        If Settings.VuMetersEnabled Then
            With Settings
                Select Case .AudioMonitorSettings.Source.SourceType
                    ' The monitor type follows the configured source type. RemoteWDM assigns
                    ' nothing, so AudioMonitor keeps whatever value it held before.
                    Case AudioMonitorCore6.AudioMonitorSource.SourceTypeEnum.LineIn : AudioMonitor = New AudioMonitorCore6.AudioMonitorLineIn(.AudioMonitorSettings)
                    Case AudioMonitorCore6.AudioMonitorSource.SourceTypeEnum.RemoteTCP : AudioMonitor = New AudioMonitorCore6.AudioMonitorRemoteTCP(.AudioMonitorSettings)
                    Case AudioMonitorCore6.AudioMonitorSource.SourceTypeEnum.RemoteWDM

                End Select
            End With

            If AudioMonitor IsNot Nothing Then
                ' The lambda reads _AudioMonitor when it runs, after the delay, rather than
                ' capturing the monitor created above. A close during the delay clears it, and
                ' then nothing is started.
                tasks.Add(Task.Run(Async Function()
                                       Await Task.Delay(500)
                                       Dim monitor = _AudioMonitor
                                       Return monitor IsNot Nothing AndAlso Await monitor.StartupAsync()
                                   End Function))
            End If
        End If

        ' Do work
        Dim work = DoStartConnectionWorkAsync(silentMode)
        tasks.Add(work)

        ' Both tasks must finish before the result is read. An exception from either one rethrows
        ' here and skips the event, while a False from the monitor startup is not checked and does
        ' not stop the connection.
        Await Task.WhenAll(tasks)
        ' The work task has already completed here, so Result returns without blocking.
        If Not work.Result Then Return False

        RaiseEvent ConnectionStarted(Me, New EventArgs())

        Return True
    End Function

    ''' <summary>
    ''' Public, so it can be called directly, without the audio monitor shutdown and the
    ''' ConnectionClosed event that CloseConnectionAsync adds around it.
    ''' </summary>
    Public MustOverride Function DoCloseConnectionWorkAsync() As Task
    ''' <summary>
    ''' Async Sub because it serves as the CloseCommand delegate, so the command returns before the
    ''' close work ends.
    ''' </summary>
    Private Async Sub CloseConnectionAsync()
        ' Audio monitor, shut down even if VU meters were turned off while it ran
        If _AudioMonitor IsNot Nothing Then
            If _AudioMonitor IsNot Nothing Then
                _AudioMonitor.Shutdown()
            End If
            ' Cleared through the property so bindings see the monitor removed, and this happens
            ' before the subclass close work starts.
            AudioMonitor = Nothing
        End If

        ' Do work
        Await DoCloseConnectionWorkAsync()

        RaiseEvent ConnectionClosed(Me, New EventArgs())
    End Sub

    ''' <summary>
    ''' These abstract members supply the live connection facts. Caption reads
    ''' RemoteStationInformation, and the connect, toggle and close commands read ConnectionState.
    ''' </summary>
    Public MustOverride ReadOnly Property IsConnected() As Boolean
    Public MustOverride ReadOnly Property RemoteStationInformation() As StationInfo
    Public MustOverride ReadOnly Property ConnectionState() As MyriadCore6.Connections.Responses.ConnectionStateEnum
    Public MustOverride ReadOnly Property RemoteSettings() As MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.Settings
    Public MustOverride ReadOnly Property RemoteStationEnablerCodeInformation As Stations.StationEnablerCodeInfo
    Public MustOverride ReadOnly Property RemoteStationSettings As StationSettings
    Public MustOverride ReadOnly Property MediaPlayersAllowed As Boolean

    ''' <summary>
    ''' Leaves Settings Nothing, so it must be assigned before any mode flag is set or a connection
    ''' is started.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores the settings straight into the field, so no PropertyChanged is raised during
    ''' construction.
    ''' </summary>
    Public Sub New(newSettings As Settings)
        _Settings = newSettings
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Protected Friend, so subclasses can announce their own properties, including the abstract
    ''' ones above, through the same event.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
End Namespace
