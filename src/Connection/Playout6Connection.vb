Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.UI

Namespace Connection
''' <summary>
''' A connection to a playout server through its PlayoutManagerClient. The display flags start from
''' the connection's Settings; the media players and favourites come from the server once connected.
''' </summary>
Public Class Playout6Connection
    Inherits RemoteConnectionBase

    Private WithEvents _PlayoutClientConnection As New PlayoutManagerClient()
    Public ReadOnly Property PlayoutClientConnection As PlayoutManagerClient
        Get
            Return _PlayoutClientConnection
        End Get
    End Property

    Private ReadOnly _DashboardViewModel As DashboardViewModel
    Public ReadOnly Property DashboardViewModel As DashboardViewModel
        Get
            Return _DashboardViewModel
        End Get
    End Property

    Public Sub New(newSettings As Settings)
        MyBase.New(newSettings)

        _DashboardViewModel = New DashboardViewModel(_PlayoutClientConnection)
        RemoteFavouritesModel = New RemoteFavouritesModel With {.Connection = _PlayoutClientConnection}
        AddHandler RemoteQae.PropertyChanged, Sub(sender, e) QaeGoCommand.RaiseCanExecuteChanged()

        With newSettings
            ShowClock = .ShowClock
            ShowDashboard = .ShowDashboard
            ShowLog = .ShowLog
            ShowFavourites = .ShowFavourites
            ShowSmartInfo = .ShowSmartInfo
            ShowMediaPlayers = .ShowMediaPlayers
            ShowVuMeters = .ShowVuMeters
            AllowLogEditsInCompactMode = .AllowLogEditsInCompactMode
        End With
    End Sub

    ''' <summary>
    ''' Single-station modes connect to the server's own station, multi-station modes to the chosen
    ''' station, and PlayoutViaRES to its RES station as the given user. A split station also gives
    ''' its split id.
    ''' </summary>
    Protected Overrides Async Function DoStartConnectionWorkAsync(silentMode As Boolean) As Task(Of Boolean)
        Dim stationId As Integer = 0
        Dim userName As String = Nothing
        Dim password As String = Nothing
        Select Case Settings.MyriadPlayoutMode
            Case Settings.MyriadPlayoutModeEnum.MultiStation, Settings.MyriadPlayoutModeEnum.MultiStationEngine
                stationId = Settings.StationId
            Case Settings.MyriadPlayoutModeEnum.PlayoutViaRES
                stationId = Settings.StationIdViaRes
                userName = Settings.Username
                password = Settings.PasswordPlain
        End Select

        Dim connected As Boolean = Await _PlayoutClientConnection.ConnectAsync(Settings.ComputerAddress, stationId, If(Settings.IsSplitStation, Settings.SplitId, 0), userName, password)
        If connected Then
            RemoteFavouritesModel.MediaPlayers = MediaPlayers
            Await RemoteFavouritesModel.LoadAllSetsAsync(silentMode)
        End If
        Return connected
    End Function

    Public Overrides Async Function DoCloseConnectionWorkAsync() As Task
        Await _PlayoutClientConnection.DisconnectAsync()
    End Function

    ''' <summary>
    ''' Runs for every state change, including a server that goes away: the players follow the
    ''' connection, and everything read from the client is announced again.
    ''' </summary>
    Private Sub _PlayoutClientConnection_ConnectionStateChanged(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutClientConnection.ConnectionStateChanged
        MediaPlayers = If(sender.IsConnected, sender.MediaEngineRemote?.RemoteMediaPlayers, Nothing)

        NotifyPropertyChanged(NameOf(IsConnected))
        NotifyPropertyChanged(NameOf(ConnectionState))
        NotifyPropertyChanged(NameOf(RemoteStationInformation))
        NotifyPropertyChanged(NameOf(RemoteSettings))
        NotifyPropertyChanged(NameOf(RemoteStationEnablerCodeInformation))
        NotifyPropertyChanged(NameOf(RemoteStationSettings))
        NotifyPropertyChanged(NameOf(Caption))

        ConnectCommand.RaiseCanExecuteChanged()
        CloseCommand.RaiseCanExecuteChanged()
        QaeGoCommand.RaiseCanExecuteChanged()
    End Sub

    Protected Overrides Function CanQaeGo() As Boolean
        Return IsConnected AndAlso RemoteQae.CanGo
    End Function

    Protected Overrides Async Sub QaeGo()
        Try
            Await _PlayoutClientConnection.QaeGoAsync(RemoteQae.LogReference)
        Catch ex As Exception
            ReportError("starting the chosen log item", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The flag changes first, and the server is then told the new state.
    ''' </summary>
    Protected Overrides Async Sub ToggleDucking()
        IsDuckingActive = Not IsDuckingActive
        Try
            Await _PlayoutClientConnection.SetDuckingAsync(IsDuckingActive)
        Catch ex As Exception
            ReportError("changing the ducking on the server", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The log view and dashboard are shown or hidden by the view; the connection has nothing to do.
    ''' </summary>
    Protected Overrides Sub ShowLogChanged(newValue As Boolean)
    End Sub

    Protected Overrides Sub ShowDashboardChanged(newValue As Boolean)
    End Sub

    ''' <summary>
    ''' MediaPlayersAllowed follows ShowMediaPlayers, and the base class announces both.
    ''' </summary>
    Protected Overrides Sub ShowMediaPlayersChanged(newValue As Boolean)
    End Sub

    Public Overrides ReadOnly Property MediaPlayersAllowed As Boolean
        Get
            Return ShowMediaPlayers
        End Get
    End Property

    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            Return _PlayoutClientConnection.IsConnected
        End Get
    End Property

    Public Overrides ReadOnly Property ConnectionState As ConnectionStateEnum
        Get
            Return _PlayoutClientConnection.ConnectionState
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteStationInformation As StationInfo
        Get
            Return _PlayoutClientConnection.StationInformation
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteSettings As IPlayoutManager.Settings
        Get
            Return _PlayoutClientConnection.Settings
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteStationEnablerCodeInformation As Stations.StationEnablerCodeInfo
        Get
            Return _PlayoutClientConnection.StationEnablerCodeInformation
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteStationSettings As StationSettings
        Get
            Return _PlayoutClientConnection.MyriadStationSettings
        End Get
    End Property

End Class
End Namespace
