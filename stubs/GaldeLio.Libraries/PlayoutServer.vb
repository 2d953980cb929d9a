' Stand-in for the playout server, a host program that is not rebuilt here. A PlayoutServer started
' at an address holds what a real server would send to its clients; nothing in it is made up: a
' test, or a person, fills it through its members, and it raises the server's notifications to
' the PlayoutManagerClient stand-ins connected to it, in process.
Imports System.Collections.Concurrent
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.SmartInfo

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Public Class PlayoutServer
        Private Shared ReadOnly RunningServers As New ConcurrentDictionary(Of String, PlayoutServer)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly _Clients As New List(Of PlayoutManagerClient)

        Public ReadOnly Property Address As String
        ''' <summary>
        ''' The stations a client may connect to; the first is used when a client asks for station 0.
        ''' </summary>
        Public ReadOnly Property Stations As New List(Of StationInfo)
        ''' <summary>
        ''' Passwords by user name, for clients that connect with a user name.
        ''' </summary>
        Public ReadOnly Property Credentials As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property Settings As New IPlayoutManager.Settings
        Public Property StationEnablerCodeInformation As New StationEnablerCodeInfo
        Public Property DatabaseSettings As New DatabaseSettings
        Public Property StationSettings As New StationSettings
        Public ReadOnly Property FavouritesSetsLists As New Dictionary(Of DbCoreShared.FavouritesTypeEnum, FavouritesSetsList)
        ''' <summary>
        ''' The contents of the favourites sets, found by type and title.
        ''' </summary>
        Public ReadOnly Property FavouritesSets As New List(Of FavouritesSet)
        ''' <summary>
        ''' Advert breaks by split id.
        ''' </summary>
        Public ReadOnly Property SplitBreaks As New Dictionary(Of Integer, List(Of AdvertBreak))
        Public ReadOnly Property Log As New List(Of LogItem)
        Public ReadOnly Property MediaPlayers As New MediaPlayers
        Public Property IsDuckingActive As Boolean

        Private Sub New(address As String)
            Me.Address = address
        End Sub

        ''' <summary>
        ''' Starts a server that clients reach at this address.
        ''' </summary>
        Public Shared Function Start(address As String) As PlayoutServer
            Dim server As New PlayoutServer(address)
            If Not RunningServers.TryAdd(address, server) Then Throw New InvalidOperationException($"A server is already running at {address}.")
            Return server
        End Function

        ''' <summary>
        ''' Stops the server: its clients are disconnected and the address no longer answers.
        ''' </summary>
        Public Sub [Stop]()
            Dim removed As PlayoutServer = Nothing
            RunningServers.TryRemove(Address, removed)
            For Each client In ConnectedClients()
                client.OnServerLeft()
            Next
            SyncLock _Clients
                _Clients.Clear()
            End SyncLock
        End Sub

        Friend Shared Function Find(address As String) As PlayoutServer
            Dim server As PlayoutServer = Nothing
            If address IsNot Nothing Then RunningServers.TryGetValue(address.Trim(), server)
            Return server
        End Function

        ''' <summary>
        ''' Refuses a wrong user name or password, and a station the server does not have.
        ''' </summary>
        Friend Function Join(client As PlayoutManagerClient, stationId As Integer, userName As String, password As String, ByRef station As StationInfo) As Boolean
            If Not String.IsNullOrEmpty(userName) Then
                Dim knownPassword As String = Nothing
                If Not Credentials.TryGetValue(userName, knownPassword) OrElse knownPassword <> If(password, "") Then Return False
            End If
            station = If(stationId = 0, Stations.FirstOrDefault(), Stations.FirstOrDefault(Function(s) s.StationId = stationId))
            If stationId <> 0 AndAlso station Is Nothing Then Return False
            SyncLock _Clients
                _Clients.Add(client)
            End SyncLock
            Return True
        End Function

        Friend Sub Leave(client As PlayoutManagerClient)
            SyncLock _Clients
                _Clients.Remove(client)
            End SyncLock
        End Sub

        Private Function ConnectedClients() As List(Of PlayoutManagerClient)
            SyncLock _Clients
                Return _Clients.ToList()
            End SyncLock
        End Function

#Region "Players"
        ''' <summary>
        ''' Loads the media (or the log item) into the player with that id, or into a new player for id
        ''' 0, and gives the player's id.
        ''' </summary>
        Friend Function StartPlayer(playerId As Integer, mediaId As Integer, logReference As Integer, play As Boolean) As Integer
            SyncLock MediaPlayers
                If playerId <= 0 Then playerId = If(MediaPlayers.Players.Count = 0, 1, MediaPlayers.Players.Keys.Max() + 1)
                MediaPlayers.Players(playerId) = New MediaPlayerBase With {
                    .MediaId = mediaId,
                    .LogReference = logReference,
                    .State = New MediaPlayerState With {.HasContent = True, .IsPlaying = play}
                }
            End SyncLock
            Return playerId
        End Function

        ''' <summary>
        ''' A split group is an item of a jukebox set; False when no jukebox set holds that reference.
        ''' </summary>
        Friend Function StartSplitGroup(itemReference As Integer, play As Boolean) As Boolean
            Dim jukeboxSets As FavouritesSetsList = Nothing
            If Not FavouritesSetsLists.TryGetValue(DbCoreShared.FavouritesTypeEnum.Jukebox, jukeboxSets) Then Return False
            Dim item = jukeboxSets.Items.SelectMany(Function(s) s.StaticItems).FirstOrDefault(Function(i) i.ItemReference = itemReference)
            If item Is Nothing Then Return False
            StartPlayer(0, item.MediaId, 0, play)
            Return True
        End Function

        Friend Function StartLogItem(logReference As Integer) As Boolean
            If Not Log.Any(Function(i) i.Reference = logReference) Then Return False
            StartPlayer(0, 0, logReference, True)
            Return True
        End Function
#End Region

#Region "Notifications"
        Public Sub ChangeActiveStation(station As StationInfo)
            For Each client In ConnectedClients()
                client.OnActiveStationChanged(station)
            Next
        End Sub

        Public Sub ChangeDatabaseSettings(settings As DatabaseSettings)
            DatabaseSettings = settings
            For Each client In ConnectedClients()
                client.OnDatabaseSettingsChanged()
            Next
        End Sub

        Public Sub ChangeStationSettings(settings As StationSettings)
            StationSettings = settings
            For Each client In ConnectedClients()
                client.OnStationSettingsChanged()
            Next
        End Sub

        Public Sub SendSmartInformation(info As SmartInfoItem)
            For Each client In ConnectedClients()
                client.OnSmartInformation(info)
            Next
        End Sub

        Public Sub SendWeatherReport(report As Weather.WeatherReport)
            For Each client In ConnectedClients()
                client.OnWeatherReport(report)
            Next
        End Sub

        Public Sub SendTrafficReport(report As Traffic.TrafficReport)
            For Each client In ConnectedClients()
                client.OnTrafficReport(report)
            Next
        End Sub

        Public Sub SendCustomTabReport(tabNumber As Integer, report As SmartInfoCustomTabReport)
            For Each client In ConnectedClients()
                client.OnCustomTabReport(New SmartInfoEngine.CustomTabReportUpdatedEventArgs With {.TabNumber = tabNumber, .CustomReport = report})
            Next
        End Sub

        Public Sub NotifySplitBreak(notification As SplitBreakNotificationEventArgs)
            For Each client In ConnectedClients()
                client.OnSplitBreakNotification(notification)
            Next
        End Sub

        Public Sub ChangeCurrentUser(user As MyriadUser)
            For Each client In ConnectedClients()
                client.OnCurrentUserChanged(user)
            Next
        End Sub
#End Region

    End Class

End Namespace
