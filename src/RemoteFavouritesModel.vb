' Drives the favourites view from a remote playout manager connection instead of local data.
' LoadAllSetsAsync fetches the personal, shared and jukebox set lists through Connection and then
' selects the first personal set. SelectSetAsync and RefreshSet fill CurrentSet by building
' jukebox sets locally from a list item's static items, or by asking the connection for any other
' set type. The cue and play methods send commands to the connection, and a user change on the
' connection reloads the personal sets. Connection must be assigned before any of this does
' anything, and RefreshSet's jukebox branch relies on NetworkSets already being loaded.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Prism
Imports Prism.Ioc
Imports Telerik.Windows.Controls

Public Class RemoteFavouritesModel
    Inherits FavouritesModel

#Region "Public Properties"
    ''' <summary>
    ''' Declared WithEvents so the CurrentUserChangedEvent handler follows whichever client is
    ''' assigned, and is detached from the previous client when it is replaced.
    ''' </summary>
    Private WithEvents _Connection As PlayoutManagerClient
    Public Property Connection() As PlayoutManagerClient
        Get
            Return _Connection
        End Get
        Set(ByVal value As PlayoutManagerClient)
            ' While the field is Nothing, every assignment raises the change notification,
            ' including an assignment of Nothing.
            If (((_Connection) Is (Nothing)) OrElse (Not _Connection.Equals(value))) Then
                _Connection = value
                NotifyPropertyChanged("Connection")
            End If
        End Set
    End Property
#End Region

#Region "Public Methods"
    Protected Overrides Sub RefreshSet()
        If (_Connection Is Nothing OrElse CurrentSet Is Nothing) Then Return

        Dim current As FavouritesSet = CurrentSet
        MetricsWatcher.TrackEvent("RefreshSet", Metrics.GetPropertiesFromPairsArray({"setType", current.SetType.ToString()}), Nothing)
        Select Case current.SetType
            Case DbCoreShared.FavouritesTypeEnum.Jukebox
                ' Matches on title alone against NetworkSets as filled by LoadAllSetsAsync. With
                ' no match, CurrentSet stays unchanged.
                Dim setItem As FavouritesSetListItem = Me.NetworkSets.Items.FirstOrDefault(Function(f) f.Title.Equals(current.Title))
                If (setItem IsNot Nothing) Then
                    Dim [set] As New FavouritesSet(current.SetType, Nothing, 0) With {.Title = current.Title}
                    For Each fav As FavouriteItemViewModel In setItem.StaticItems
                        ' FavouriteIndex is 1-based, and items at 0 or below are left out. For
                        ' example, index 3 fills slot 2 of FavouritesList.
                        If fav.FavouriteIndex > 0 Then
                            With [set].FavouritesList(fav.FavouriteIndex - 1)
                                .MediaItem = fav.MediaItem
                                .ItemReference = fav.ItemReference
                            End With
                        End If
                    Next
                    CurrentSet = [set]
                End If
            Case Else
                ' this isn't an async task so don't care about the result.
                Task.Run(
                    Async Function()
                        Dim result As FavouritesSet = Await _Connection.FavouritesGetSetsListAsync(current.SetType, current.Title)
                        If result IsNot Nothing Then CurrentSet = result
                    End Function)
        End Select
    End Sub
#End Region

#Region "Public Async Methods"
    ''' <summary>
    ''' Jukebox items are cued as a split group by ItemReference and all other items by MediaId. The
    ''' returned values are not used, so the caller always receives Nothing.
    ''' </summary>
    Public Overrides Async Function CueFavouriteAsync(ByVal item As FavouriteItemViewModel, ByVal playMode As FavouritesPreferences.PlayModeEnum, ByVal silentMode As Boolean) As Task(Of MediaPlayerBase)
        If (Connection Is Nothing) Then Return Nothing

        MetricsWatcher.TrackEvent("CueFavourite", Metrics.GetPropertiesFromPairsArray({"playMode", playMode.ToString()}), Nothing)
        With Connection
            ' favourites cue replaces existing players, dont need to look
            If (item.SetType = DbCoreShared.FavouritesTypeEnum.Jukebox) Then
                Dim b As BooleanResult = Await .FavouritesCueSplitGroupAsync(item.ItemReference, playMode)
            Else
                Dim id As Integer = Await .FavouritesCueItemAsync(0, item.MediaId, playMode)
            End If
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the three lists one after another, then selects the first personal set. Returns
    ''' False only when there is no connection, and exceptions from the calls reach the caller.
    ''' </summary>
    Public Overrides Async Function LoadAllSetsAsync(ByVal silentMode As Boolean) As Task(Of Boolean)
        Dim result As Boolean = False
        If (Connection Is Nothing) Then Return result

        With Connection
            Me.PersonalSets = Await .FavouritesGetSetsListAsync(DbCoreShared.FavouritesTypeEnum.Personal)

            Me.SharedSets = Await .FavouritesGetSetsListAsync(DbCoreShared.FavouritesTypeEnum.Shared)

            Me.NetworkSets = Await .FavouritesGetSetsListAsync(DbCoreShared.FavouritesTypeEnum.Jukebox)

            Await Me.SelectSetAsync(Me.PersonalSets?.Items?.FirstOrDefault())
        End With
        result = True
        Return result
    End Function

    ''' <summary>
    ''' Uses the same split as RefreshSet but builds jukebox sets from the given list item directly.
    ''' Unlike RefreshSet, a Nothing result from the connection is still assigned to CurrentSet.
    ''' </summary>
    Public Overrides Async Function SelectSetAsync(item As FavouritesSetListItem) As Task
        If (item IsNot Nothing AndAlso _Connection IsNot Nothing) Then
            MetricsWatcher.TrackEvent("SelectSet", Metrics.GetPropertiesFromPairsArray({"setType", item.SetType.ToString()}), Nothing)
            Dim [set] As FavouritesSet
            If item.SetType = DbCoreShared.FavouritesTypeEnum.Jukebox Then
                [set] = New FavouritesSet(item.SetType, Nothing, 0) With {.Title = item.Title}
                For Each fav As FavouriteItemViewModel In item.StaticItems
                    If fav.FavouriteIndex > 0 Then
                        With [set].FavouritesList(fav.FavouriteIndex - 1)
                            .MediaItem = fav.MediaItem
                            .ItemReference = fav.ItemReference
                        End With
                    End If
                Next
            Else
                [set] = Await _Connection.FavouritesGetSetsListAsync(item.SetType, item.Title)
            End If
            CurrentSet = [set]
        End If
    End Function

    ''' <summary>
    ''' For non-jukebox items, the player id returned by the connection is looked up in
    ''' MediaPlayers. When it is found, that player is attached to the item and returned; otherwise
    ''' the result is Nothing.
    ''' </summary>
    Public Overrides Async Function PlayFavouriteAsync(ByVal item As FavouriteItemViewModel, ByVal playMode As FavouritesPreferences.PlayModeEnum, ByVal silentMode As Boolean) As Task(Of MediaPlayerBase)
        If (Me.Connection Is Nothing) Then Return Nothing

        MetricsWatcher.TrackEvent("PlayFavourite", Metrics.GetPropertiesFromPairsArray({"playMode", playMode.ToString()}), Nothing)
        With Me.Connection
            ' favourites play replaces existing players, dont need to look
            If (item.SetType = DbCoreShared.FavouritesTypeEnum.Jukebox) Then
                Dim b As BooleanResult = Await .FavouritesPlaySplitGroupAsync(item.ItemReference, playMode)
            Else
                Dim playerId As Integer = Await .FavouritesPlayItemAsync(0, item.MediaId, playMode)
                ' If MediaPlayers or Players is Nothing, the condition evaluates to Nothing, which
                ' If treats as False.
                If MediaPlayers?.Players?.ContainsKey(playerId) Then
                    Dim player = Me.MediaPlayers.Players(playerId)
                    If player IsNot Nothing Then item.MediaPlayer = player
                    Return player
                End If
            End If

        End With
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Only the personal sets are reloaded here, while the shared and jukebox lists are left as
    ''' they were. Because this is an Async Sub, any failure is caught and dropped so it cannot
    ''' escape the event handler.
    ''' </summary>
    Private Async Sub _Connection_CurrentUserChangedEvent(sender As PlayoutManagerClient, user As MyriadUser) Handles _Connection.CurrentUserChangedEvent
        ' slight delay to allow some processing in upstream
        Await Task.Delay(250)
        Try
            ' favourites
            Me.PersonalSets = Await sender.FavouritesGetSetsListAsync(DbCoreShared.FavouritesTypeEnum.Personal)
            ' might need to also load the first favourites set
            If Me.PersonalSets Is Nothing OrElse Not Me.PersonalSets.HasItems Then
                ' A user with no personal sets is shown none of the previous user's.
                Me.CurrentSet = Nothing
            ElseIf Me.PersonalSets.HasItems Then
                ' Loads the first personal set of the new user in place of whatever set was
                ' current.
                Await Me.SelectSetAsync(Me.PersonalSets.Items.FirstOrDefault())
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
