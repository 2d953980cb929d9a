' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not available here): favourites
' data and the favourites model base, only with the members the project uses. No WPF type is used.
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Public Class FavouritesTilePreferences
    End Class

    Public Class FavouritesPreferences
        Public Enum PlayModeEnum
            [Default]
        End Enum
    End Class

    Public Class FavouriteItemViewModel
        ''' <summary>
        ''' 1-based slot of the item in its set; 0 when it has no slot.
        ''' </summary>
        Public Property FavouriteIndex As Integer
        Public Property SetType As DbCoreShared.FavouritesTypeEnum
        Public Property MediaItem As MediaItem
        Public Property MediaId As Integer
        Public Property ItemReference As Integer
        Public Property MediaPlayer As MediaPlayerBase
    End Class

    Public Class FavouritesSetListItem
        Public Property Title As String
        Public Property SetType As DbCoreShared.FavouritesTypeEnum
        Public Property StaticItems As New List(Of FavouriteItemViewModel)
    End Class

    ''' <summary>
    ''' The sets of one favourites type.
    ''' </summary>
    Public Class FavouritesSetsList
        Public Property Items As New List(Of FavouritesSetListItem)

        Public ReadOnly Property HasItems As Boolean
            Get
                Return Items IsNot Nothing AndAlso Items.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One set of favourites, laid out as a fixed number of slots.
    ''' </summary>
    Public Class FavouritesSet
        Public Const SLOT_COUNT As Integer = 24

        Public Property Title As String
        Public ReadOnly Property SetType As DbCoreShared.FavouritesTypeEnum
        Public ReadOnly Property FavouritesList As New List(Of FavouriteItemViewModel)

        Public Sub New(setType As DbCoreShared.FavouritesTypeEnum, owner As MyriadUser, stationId As Integer)
            Me.SetType = setType
            For slot As Integer = 1 To SLOT_COUNT
                FavouritesList.Add(New FavouriteItemViewModel With {.FavouriteIndex = slot, .SetType = setType})
            Next
        End Sub
    End Class

    Public MustInherit Class FavouritesModel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Protected ReadOnly Property MetricsWatcher As New Common6.Metrics.WindowWatcher(Me)

        ''' <summary>
        ''' The players that played favourites are found in, by the id the server answers with.
        ''' </summary>
        Public Property MediaPlayers As MediaPlayers

        Private _CurrentSet As FavouritesSet
        Public Property CurrentSet As FavouritesSet
            Get
                Return _CurrentSet
            End Get
            Set(value As FavouritesSet)
                _CurrentSet = value
                NotifyPropertyChanged(NameOf(CurrentSet))
            End Set
        End Property

        Private _PersonalSets As FavouritesSetsList
        Public Property PersonalSets As FavouritesSetsList
            Get
                Return _PersonalSets
            End Get
            Set(value As FavouritesSetsList)
                _PersonalSets = value
                NotifyPropertyChanged(NameOf(PersonalSets))
            End Set
        End Property

        Private _SharedSets As FavouritesSetsList
        Public Property SharedSets As FavouritesSetsList
            Get
                Return _SharedSets
            End Get
            Set(value As FavouritesSetsList)
                _SharedSets = value
                NotifyPropertyChanged(NameOf(SharedSets))
            End Set
        End Property

        Private _NetworkSets As FavouritesSetsList
        Public Property NetworkSets As FavouritesSetsList
            Get
                Return _NetworkSets
            End Get
            Set(value As FavouritesSetsList)
                _NetworkSets = value
                NotifyPropertyChanged(NameOf(NetworkSets))
            End Set
        End Property

        ''' <summary>
        ''' Reloads the current set; the favourites view's Refresh button calls it.
        ''' </summary>
        Public Sub Refresh()
            RefreshSet()
        End Sub

        Protected MustOverride Sub RefreshSet()
        Public MustOverride Function CueFavouriteAsync(item As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As Task(Of MediaPlayerBase)
        Public MustOverride Function PlayFavouriteAsync(item As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As Task(Of MediaPlayerBase)
        Public MustOverride Function LoadAllSetsAsync(silentMode As Boolean) As Task(Of Boolean)
        Public MustOverride Function SelectSetAsync(item As FavouritesSetListItem) As Task
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.SmartInfo
    Public Class SmartInfoEngine
        Public Class CustomTabReportUpdatedEventArgs
            Inherits EventArgs

            Public Property TabNumber As Integer
            Public Property CustomReport As MyriadDatabaseCore6.SmartInfo.SmartInfoCustomTabReport
        End Class
    End Class
End Namespace
