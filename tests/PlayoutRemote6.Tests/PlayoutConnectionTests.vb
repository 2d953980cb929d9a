Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutRemote6.Connection
Imports Xunit

''' <summary>
''' A Playout6Connection built from its Settings, as MainWindow builds it, against a stand-in server
''' that each test fills and stops.
''' </summary>
Public Class PlayoutConnectionTests

    ''' <summary>
    ''' Every server gets station 1 named "Studio A", which is where a connection's caption "Studio
    ''' A on connect.test" comes from.
    ''' </summary>
    Private Shared Function StartServer(address As String) As PlayoutServer
        Dim server = PlayoutServer.Start(address)
        server.Stations.Add(New StationInfo With {.StationId = 1, .StationName = "Studio A"})
        Return server
    End Function

    ''' <summary>
    ''' The player object placed in the server's Players under this id is the one returned, so a
    ''' test can read its CurrentVolume after sending commands.
    ''' </summary>
    Private Shared Function AddPlayer(server As PlayoutServer, id As Integer, volume As Single) As MediaPlayerBase
        Dim player As New MediaPlayerBase With {.CurrentVolume = volume, .State = New MediaPlayerState With {.HasContent = True}}
        server.MediaPlayers.Players(id) = player
        Return player
    End Function

    ''' <summary>
    ''' The server lists personal sets with these titles and holds the contents of the first.
    ''' </summary>
    Private Shared Function ServePersonalSets(server As PlayoutServer, ParamArray titles As String()) As FavouritesSetsList
        ' The list is stored under the Personal type, and one set titled after titles(0) is added,
        ' so at least one title must be passed.
        Dim personal As New FavouritesSetsList
        For Each title In titles
            personal.Items.Add(New FavouritesSetListItem With {.Title = title, .SetType = DbCoreShared.FavouritesTypeEnum.Personal})
        Next
        server.FavouritesSetsLists(DbCoreShared.FavouritesTypeEnum.Personal) = personal
        server.FavouritesSets.Add(New FavouritesSet(DbCoreShared.FavouritesTypeEnum.Personal, Nothing, 0) With {.Title = titles(0)})
        Return personal
    End Function

    ''' <summary>
    ''' Wait with a timeout returns False rather than hanging if the connection never finishes
    ''' starting, which fails the assertion instead.
    ''' </summary>
    Private Shared Function Connect(address As String) As Playout6Connection
        Dim connection As New Playout6Connection(New Settings(address) With {.MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.SingleStation})
        Assert.True(connection.StartConnectionAsync(True).Wait(TimeSpan.FromSeconds(10)))
        Return connection
    End Function

    <Fact>
    Public Sub ConnectsToTheServerAndDisconnects()
        Dim server = StartServer("connect.test")
        Try
            Dim connection As New Playout6Connection(New Settings("connect.test"))
            Dim started As Boolean
            ' The handler only sets the local flag; it is checked once StartConnectionAsync has
            ' been waited on.
            AddHandler connection.ConnectionStarted, Sub(sender, e) started = True

            connection.StartConnectionAsync(True).Wait()

            Assert.True(started)
            Assert.True(connection.IsConnected)
            Assert.Equal(ConnectionStateEnum.Connected, connection.ConnectionState)
            Assert.Equal("Studio A on connect.test", connection.Caption)
            ' ConnectCommand is disabled while connected and enabled again once CloseCommand has
            ' run.
            Assert.False(connection.ConnectCommand.CanExecute())

            connection.CloseCommand.Execute()

            Assert.False(connection.IsConnected)
            Assert.Equal(ConnectionStateEnum.Disconnected, connection.ConnectionState)
            Assert.True(connection.ConnectCommand.CanExecute())
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DoesNotConnectWhereNoServerRuns()
        ' No server is started under this address, so the state ends as NotConnected, unlike the
        ' Rejected state that wrong credentials give.
        Dim connection As New Playout6Connection(New Settings("nobody.test"))

        connection.StartConnectionAsync(True).Wait()

        Assert.False(connection.IsConnected)
        Assert.Equal(ConnectionStateEnum.NotConnected, connection.ConnectionState)
    End Sub

    <Fact>
    Public Sub ConnectsThroughResOnlyWithTheUsersPassword()
        Dim server = StartServer("res.test")
        server.Stations.Add(New StationInfo With {.StationId = 7, .StationName = "Studio B"})
        server.Credentials("anna") = "secret"
        Try
            ' The first connection uses the wrong password and is refused; the same settings
            ' object is then given the right password and used for a second connection.
            Dim settings As New Settings("res.test") With {.MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.PlayoutViaRES, .StationIdViaRes = 7, .Username = "anna", .PasswordPlain = "wrong"}
            Dim refused As New Playout6Connection(settings)
            refused.StartConnectionAsync(True).Wait()
            Assert.Equal(ConnectionStateEnum.Rejected, refused.ConnectionState)

            settings.PasswordPlain = "secret"
            Dim accepted As New Playout6Connection(settings)
            accepted.StartConnectionAsync(True).Wait()
            Assert.True(accepted.IsConnected)
            ' StationIdViaRes 7 picks the second station the server lists, "Studio B", not station
            ' 1.
            Assert.Equal("Studio B", accepted.RemoteStationInformation.StationName)
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Each press adds 20: 50 becomes 70, 90 would become 110 and is held at 100, and the player
    ''' marked IsFadeOutClosing stays at 30.
    ''' </summary>
    <Fact>
    Public Sub IncreaseVolumeRaisesEachPlayerBy20UpTo100AndLeavesAClosingPlayerAlone()
        Dim server = StartServer("volume-up.test")
        Try
            Dim quiet = AddPlayer(server, 1, 50)
            Dim loud = AddPlayer(server, 2, 90)
            Dim closing = AddPlayer(server, 3, 30)
            closing.IsFadeOutClosing = True
            Dim connection = Connect("volume-up.test")
            Assert.True(connection.IncreaseVolumeCommand.CanExecute())

            connection.IncreaseVolumeCommand.Execute()

            Assert.Equal({70.0F, 100.0F, 30.0F}, {quiet.CurrentVolume, loud.CurrentVolume, closing.CurrentVolume})
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The first press brings 80 down to the quietest level, 60, without lowering that one; the
    ''' second takes 20 off both, leaving 40 and 40.
    ''' </summary>
    <Fact>
    Public Sub DecreaseVolumeFirstAlignsPlayersToTheQuietestThenLowersThemTogether()
        Dim server = StartServer("volume-down.test")
        Try
            Dim loud = AddPlayer(server, 1, 80)
            Dim quiet = AddPlayer(server, 2, 60)
            Dim connection = Connect("volume-down.test")

            connection.DecreaseVolumeCommand.Execute()
            Assert.Equal({60.0F, 60.0F}, {loud.CurrentVolume, quiet.CurrentVolume})

            connection.DecreaseVolumeCommand.Execute()
            Assert.Equal({40.0F, 40.0F}, {loud.CurrentVolume, quiet.CurrentVolume})
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ToggleDuckingSwitchesDuckingOnTheServer()
        Dim server = StartServer("ducking.test")
        Try
            AddPlayer(server, 1, 100)
            Dim connection = Connect("ducking.test")
            Assert.True(connection.ToggleDuckingCommand.CanExecute())

            ' The first press turns ducking on in both the connection and the server; the second
            ' turns it off on the server.
            connection.ToggleDuckingCommand.Execute()
            Assert.True(connection.IsDuckingActive)
            Assert.True(server.IsDuckingActive)

            connection.ToggleDuckingCommand.Execute()
            Assert.False(server.IsDuckingActive)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub QaeGoStartsTheChosenLogItemOnTheServer()
        Dim server = StartServer("qae.test")
        server.Log.Add(New LogItem With {.Reference = 5, .Title = "News"})
        Try
            Dim connection = Connect("qae.test")
            ' QaeGoCommand stays disabled until RemoteQae holds a log reference; 5 matches the log
            ' item the server was given.
            Assert.False(connection.QaeGoCommand.CanExecute())

            connection.RemoteQae.LogReference = 5
            Assert.True(connection.QaeGoCommand.CanExecute())
            connection.QaeGoCommand.Execute()

            ' The server had no players before, so exactly one must exist after QaeGo, and it is
            ' the one playing log item 5.
            Dim started = Assert.Single(server.MediaPlayers.Players.Values)
            Assert.Equal(5, started.LogReference)
            Assert.True(started.State.IsPlaying)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectingLoadsTheFavouritesListsAndSelectsTheFirstPersonalSet()
        Dim server = StartServer("favourites.test")
        Try
            ' The list object the server holds is kept so Assert.Same can show the model uses that
            ' very list rather than a copy.
            Dim personal = ServePersonalSets(server, "Morning", "Evening")

            Dim model = Connect("favourites.test").RemoteFavouritesModel

            Assert.Same(personal, model.PersonalSets)
            Assert.NotNull(model.SharedSets)
            Assert.NotNull(model.NetworkSets)
            Assert.Equal("Morning", model.CurrentSet.Title)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RefreshingFetchesTheCurrentSetAgainFromTheServer()
        Dim server = StartServer("refresh.test")
        Try
            ServePersonalSets(server, "Morning")
            Dim model = Connect("refresh.test").RemoteFavouritesModel
            ' The server's set is replaced by a new object with the same title, so Assert.Same on
            ' it proves the set was fetched again rather than kept.
            Dim edited As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.Personal, Nothing, 0) With {.Title = "Morning"}
            server.FavouritesSets(0) = edited
            Dim refreshed As New Threading.ManualResetEventSlim
            ' Refresh completes in the background, so the test waits up to ten seconds for
            ' CurrentSet to raise PropertyChanged.
            AddHandler model.PropertyChanged, Sub(sender, e) If e.PropertyName = NameOf(model.CurrentSet) Then refreshed.Set()

            model.Refresh()

            Assert.True(refreshed.Wait(TimeSpan.FromSeconds(10)))
            Assert.Same(edited, model.CurrentSet)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SelectingAJukeboxSetFillsSlotsByTheirOneBasedIndex()
        Dim server = StartServer("jukebox.test")
        Try
            Dim model = Connect("jukebox.test").RemoteFavouritesModel
            ' The jukebox set is built here and not served; its items carry one-based
            ' FavouriteIndex values, so index 3 lands in slot 2 and index 0 lands in no slot.
            Dim jukebox As New FavouritesSetListItem With {.Title = "Jingles", .SetType = DbCoreShared.FavouritesTypeEnum.Jukebox}
            jukebox.StaticItems.Add(New FavouriteItemViewModel With {.FavouriteIndex = 3, .ItemReference = 31})
            jukebox.StaticItems.Add(New FavouriteItemViewModel With {.FavouriteIndex = 0, .ItemReference = 99})

            model.SelectSetAsync(jukebox).Wait()

            Assert.Equal("Jingles", model.CurrentSet.Title)
            Assert.Equal(31, model.CurrentSet.FavouritesList(2).ItemReference)
            Assert.DoesNotContain(model.CurrentSet.FavouritesList, Function(slot) slot.ItemReference = 99)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PlayingAFavouriteGivesThePlayerTheServerStarted()
        Dim server = StartServer("play.test")
        Try
            AddPlayer(server, 1, 100)
            Dim model = Connect("play.test").RemoteFavouritesModel
            ' Player 1 already exists, so the player the server starts for this favourite is
            ' expected under key 2; the model returns that same object and stores it on the item.
            Dim item As New FavouriteItemViewModel With {.MediaId = 4711, .SetType = DbCoreShared.FavouritesTypeEnum.Personal}

            Dim player = model.PlayFavouriteAsync(item, FavouritesPreferences.PlayModeEnum.Default, True).Result

            Assert.Same(server.MediaPlayers.Players(2), player)
            Assert.Same(player, item.MediaPlayer)
            Assert.Equal(4711, player.MediaId)
            Assert.True(player.State.IsPlaying)
        Finally
            server.Stop()
        End Try
    End Sub

End Class
