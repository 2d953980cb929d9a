' Stand-in for the maker's playout client (GaldeLio.MyriadPlayoutCore6.Connections.SignalR, not
' available here): only the members the project uses. Instead of a network connection it talks,
' in process, to the PlayoutServer stand-in started at the address it is given; where no server
' was started it fails to connect, as with an unreachable server.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.SmartInfo

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Public Interface IPlayoutManager
        Class Settings
        End Class
    End Interface

    Public Interface ISplitManager
        Enum NotificationTypeEnum
            Refresh
            AddItem
            StartPlayback
            EndPlayback
            StopPlayback
            RemoveItem
        End Enum
    End Interface

    Public Class SplitBreakNotificationEventArgs
        Inherits EventArgs

        Public Property NotificationType As ISplitManager.NotificationTypeEnum
        Public Property BreakDateUtc As Date
        ''' <summary>
        ''' The log reference of the player the notification is about.
        ''' </summary>
        Public Property Reference As Integer
    End Class

    ''' <summary>
    ''' The log item chosen to go next on the server.
    ''' </summary>
    Public Class RemoteQae
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _LogReference As Integer
        ''' <summary>
        ''' 0 when no item is chosen.
        ''' </summary>
        Public Property LogReference As Integer
            Get
                Return _LogReference
            End Get
            Set(value As Integer)
                If _LogReference <> value Then
                    _LogReference = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LogReference)))
                End If
            End Set
        End Property

        Public ReadOnly Property CanGo As Boolean
            Get
                Return LogReference > 0
            End Get
        End Property
    End Class

    Public MustInherit Class RemoteClientConnectionBase
        Public Class StateChangeEventArgs
            Inherits EventArgs

            Public ReadOnly Property ConnectionState As ConnectionStateEnum

            Public Sub New(state As ConnectionStateEnum)
                ConnectionState = state
            End Sub
        End Class

        Public Property ConnectionState As ConnectionStateEnum
            Get
                Return _ConnectionState
            End Get
            Protected Set(value As ConnectionStateEnum)
                _ConnectionState = value
            End Set
        End Property
        Private _ConnectionState As ConnectionStateEnum

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return ConnectionState = ConnectionStateEnum.Connected
            End Get
        End Property
    End Class

    Public Class PlayoutManagerClient
        Inherits RemoteClientConnectionBase

        Public Event ConnectionStateChanged(sender As PlayoutManagerClient, e As StateChangeEventArgs)
        Public Event ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs)
        Public Event DisconnectedEvent(sender As PlayoutManagerClient, e As EventArgs)
        Public Event ActiveStationChanged(sender As PlayoutManagerClient, station As StationInfo, previousStationInfo As StationInfo)
        Public Event DatabaseSettingsChanged(sender As PlayoutManagerClient, e As EventArgs)
        Public Event StationSettingsChanged(sender As PlayoutManagerClient, e As EventArgs)
        Public Event SmartInformationReceived(sender As PlayoutManagerClient, info As SmartInfoItem)
        Public Event SmartInformationWeatherReceived(sender As PlayoutManagerClient, info As Weather.WeatherReport)
        Public Event SmartInformationTrafficReceived(sender As PlayoutManagerClient, info As Traffic.TrafficReport)
        Public Event SmartInformationCustomTabReportReceived(sender As PlayoutManagerClient, e As SmartInfoEngine.CustomTabReportUpdatedEventArgs)
        Public Event SplitPlayerBreakNotificationReceived(sender As PlayoutManagerClient, e As SplitBreakNotificationEventArgs)
        Public Event CurrentUserChangedEvent(sender As PlayoutManagerClient, user As MyriadUser)

        Private _Server As PlayoutServer
        Private _SplitId As Integer

        Public ReadOnly Property StationInformation As StationInfo
        Public ReadOnly Property MediaEngineRemote As RemoteMediaEngine

        Public ReadOnly Property Settings As IPlayoutManager.Settings
            Get
                Return _Server?.Settings
            End Get
        End Property

        Public ReadOnly Property StationEnablerCodeInformation As StationEnablerCodeInfo
            Get
                Return _Server?.StationEnablerCodeInformation
            End Get
        End Property

        Public ReadOnly Property MyriadDatabaseSettings As DatabaseSettings
            Get
                Return _Server?.DatabaseSettings
            End Get
        End Property

        Public ReadOnly Property MyriadStationSettings As StationSettings
            Get
                Return _Server?.StationSettings
            End Get
        End Property

        ''' <summary>
        ''' Station 0 is the server's first station; a split id of 0 means the station is not split.
        ''' A user name (connections through RES) must come with that user's password.
        ''' </summary>
        Public Function ConnectAsync(address As String, stationId As Integer, splitId As Integer, userName As String, password As String) As Task(Of Boolean)
            SetState(ConnectionStateEnum.Connecting)
            Dim server = PlayoutServer.Find(address)
            If server Is Nothing Then
                SetState(ConnectionStateEnum.NotConnected)
                Return Task.FromResult(False)
            End If
            Dim station As StationInfo = Nothing
            If Not server.Join(Me, stationId, userName, password, station) Then
                SetState(ConnectionStateEnum.Rejected)
                Return Task.FromResult(False)
            End If
            _Server = server
            _SplitId = splitId
            _StationInformation = station
            _MediaEngineRemote = New RemoteMediaEngine(server.MediaPlayers)
            SetState(ConnectionStateEnum.Connected)
            RaiseEvent ConnectedEvent(Me, EventArgs.Empty)
            Return Task.FromResult(True)
        End Function

        Public Function DisconnectAsync() As Task
            _Server?.Leave(Me)
            OnServerLeft()
            Return Task.CompletedTask
        End Function

        Public Function ReadCurrentSplitPlayerBreaksAsync() As Task(Of ObjectResult(Of List(Of AdvertBreak)))
            Dim breaks As List(Of AdvertBreak) = Nothing
            ConnectedServer().SplitBreaks.TryGetValue(_SplitId, breaks)
            Return Task.FromResult(New ObjectResult(Of List(Of AdvertBreak))(If(breaks, New List(Of AdvertBreak)).ToList()))
        End Function

        Public Function ReadLogAsync() As Task(Of ObjectResult(Of List(Of LogItem)))
            Return Task.FromResult(New ObjectResult(Of List(Of LogItem))(ConnectedServer().Log.ToList()))
        End Function

        Public Function FavouritesGetSetsListAsync(setType As DbCoreShared.FavouritesTypeEnum) As Task(Of FavouritesSetsList)
            Dim sets As FavouritesSetsList = Nothing
            If Not ConnectedServer().FavouritesSetsLists.TryGetValue(setType, sets) Then sets = New FavouritesSetsList
            Return Task.FromResult(sets)
        End Function

        Public Function FavouritesGetSetsListAsync(setType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of FavouritesSet)
            Return Task.FromResult(ConnectedServer().FavouritesSets.FirstOrDefault(Function(s) s.SetType = setType AndAlso s.Title = title))
        End Function

        Public Function FavouritesCueSplitGroupAsync(itemReference As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(ConnectedServer().StartSplitGroup(itemReference, False)))
        End Function

        Public Function FavouritesPlaySplitGroupAsync(itemReference As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(ConnectedServer().StartSplitGroup(itemReference, True)))
        End Function

        ''' <summary>
        ''' Loads the media into the player with that id, or into a new player for id 0, and answers
        ''' with the player's id.
        ''' </summary>
        Public Function FavouritesCueItemAsync(playerId As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of Integer)
            Return Task.FromResult(ConnectedServer().StartPlayer(playerId, mediaId, 0, False))
        End Function

        Public Function FavouritesPlayItemAsync(playerId As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of Integer)
            Return Task.FromResult(ConnectedServer().StartPlayer(playerId, mediaId, 0, True))
        End Function

        Public Function SetDuckingAsync(isActive As Boolean) As Task
            ConnectedServer().IsDuckingActive = isActive
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Starts the log item with that reference; False when the log has no such item.
        ''' </summary>
        Public Function QaeGoAsync(logReference As Integer) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(ConnectedServer().StartLogItem(logReference)))
        End Function

        Private Function ConnectedServer() As PlayoutServer
            If _Server Is Nothing Then Throw New InvalidOperationException("Not connected to a playout server.")
            Return _Server
        End Function

        Private Sub SetState(state As ConnectionStateEnum)
            If ConnectionState = state Then Return
            ConnectionState = state
            RaiseEvent ConnectionStateChanged(Me, New StateChangeEventArgs(state))
        End Sub

#Region "Notifications from the server"
        Friend Sub OnServerLeft()
            Dim wasConnected = IsConnected
            _Server = Nothing
            _StationInformation = Nothing
            _MediaEngineRemote = Nothing
            SetState(ConnectionStateEnum.Disconnected)
            If wasConnected Then RaiseEvent DisconnectedEvent(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnActiveStationChanged(station As StationInfo)
            Dim previousStation = _StationInformation
            _StationInformation = station
            RaiseEvent ActiveStationChanged(Me, station, previousStation)
        End Sub

        Friend Sub OnDatabaseSettingsChanged()
            RaiseEvent DatabaseSettingsChanged(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnStationSettingsChanged()
            RaiseEvent StationSettingsChanged(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnSmartInformation(info As SmartInfoItem)
            RaiseEvent SmartInformationReceived(Me, info)
        End Sub

        Friend Sub OnWeatherReport(report As Weather.WeatherReport)
            RaiseEvent SmartInformationWeatherReceived(Me, report)
        End Sub

        Friend Sub OnTrafficReport(report As Traffic.TrafficReport)
            RaiseEvent SmartInformationTrafficReceived(Me, report)
        End Sub

        Friend Sub OnCustomTabReport(e As SmartInfoEngine.CustomTabReportUpdatedEventArgs)
            RaiseEvent SmartInformationCustomTabReportReceived(Me, e)
        End Sub

        Friend Sub OnSplitBreakNotification(e As SplitBreakNotificationEventArgs)
            RaiseEvent SplitPlayerBreakNotificationReceived(Me, e)
        End Sub

        Friend Sub OnCurrentUserChanged(user As MyriadUser)
            RaiseEvent CurrentUserChangedEvent(Me, user)
        End Sub
#End Region
    End Class

End Namespace
