' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6.UI assembly (not available here): only the
' types and members the project uses. The clock, dashboard and favourites views have the plainest
' working look, built in code; the VU meter and smart info views keep what they are given and have
' no look of their own.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR

Namespace GaldeLio.MyriadPlayoutCore6.UI

    Public Class PlayoutCoreUIShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As Common6.DebugConfig)
        End Sub
    End Class

    Public Class DashboardViewModel
        Public ReadOnly Property Connection As PlayoutManagerClient

        Public Sub New(connection As PlayoutManagerClient)
            Me.Connection = connection
        End Sub
    End Class

    Public Class QaeLogItemViewModel
        Inherits MyriadDatabaseCore6.UI.LogItemViewModel

        Public Sub New(item As LogItem)
            MyBase.New(item)
        End Sub
    End Class

    ''' <summary>
    ''' The current time, in the view's Language, ticking each second once StartTile is called while
    ''' the view is loaded.
    ''' </summary>
    Public Class ClockView
        Inherits ContentControl

        Private WithEvents _Timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}

        Public Sub StartTile()
            ShowTime()
            _Timer.Start()
        End Sub

        Private Sub ShowTime() Handles _Timer.Tick
            Content = Date.Now.ToString("T", Language.GetSpecificCulture())
        End Sub

        Private Sub ClockView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            _Timer.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' The station name and the connection state of its ViewModel's connection, updated on the
    ''' client's state and station changes.
    ''' </summary>
    Public Class DashboardView
        Inherits ContentControl

        Private WithEvents _Connection As PlayoutManagerClient
        Private _ViewModel As DashboardViewModel

        Public Property ViewModel As DashboardViewModel
            Get
                Return _ViewModel
            End Get
            Set(value As DashboardViewModel)
                _ViewModel = value
                _Connection = value?.Connection
                ShowConnection()
            End Set
        End Property
        Public Property ShowPictures As Boolean
        Public Property StationId As Integer

        Private Sub Connection_Changed() Handles _Connection.ConnectionStateChanged, _Connection.ActiveStationChanged
            Dispatcher.InvokeAsync(AddressOf ShowConnection)
        End Sub

        Private Sub ShowConnection()
            Content = $"{_Connection?.StationInformation?.StationName}{Environment.NewLine}{_Connection?.ConnectionState}"
        End Sub
    End Class

    Public Class AudioMonitorView
        Inherits System.Windows.Controls.Control

        Public Property AudioMonitor As AudioMonitorBase
        Public Property ViewModel As AudioMonitorViewModel
    End Class

    ''' <summary>
    ''' The sets of its ViewModel to choose from, a Refresh button, and the current set's slots as
    ''' buttons: a click plays the slot's favourite, the Cue item of its context menu cues it.
    ''' </summary>
    Public Class FavouritesSetView
        Inherits ContentControl

        Private WithEvents _ViewModel As FavouritesModel
        Private WithEvents _SetsComboBox As New ComboBox
        Private WithEvents _RefreshButton As New Button With {.Content = "Refresh", .Margin = New Thickness(2, 0, 0, 0)}
        Private ReadOnly _SlotsPanel As New WrapPanel
        ''' <summary>
        ''' True while the choice follows the model, so that it is not sent back to the model.
        ''' </summary>
        Private _ShowingModel As Boolean

        Public Property TilePreferences As FavouritesTilePreferences
        Public Property StationId As Integer

        Public Property ViewModel As FavouritesModel
            Get
                Return _ViewModel
            End Get
            Set(value As FavouritesModel)
                _ViewModel = value
                ShowSets()
            End Set
        End Property

        Public Sub New()
            Dim header As New DockPanel
            DockPanel.SetDock(_RefreshButton, Dock.Right)
            header.Children.Add(_RefreshButton)
            header.Children.Add(_SetsComboBox)
            Dim layout As New DockPanel
            DockPanel.SetDock(header, Dock.Top)
            layout.Children.Add(header)
            layout.Children.Add(New ScrollViewer With {.Content = _SlotsPanel})
            Content = layout
        End Sub

        Private Sub _ViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _ViewModel.PropertyChanged
            Select Case e.PropertyName
                Case NameOf(FavouritesModel.PersonalSets), NameOf(FavouritesModel.SharedSets), NameOf(FavouritesModel.NetworkSets)
                    Dispatcher.InvokeAsync(AddressOf ShowSets)
                Case NameOf(FavouritesModel.CurrentSet)
                    Dispatcher.InvokeAsync(AddressOf ShowCurrentSet)
            End Select
        End Sub

        Private Sub ShowSets()
            _ShowingModel = True
            _SetsComboBox.Items.Clear()
            If _ViewModel IsNot Nothing Then
                For Each setsList In {_ViewModel.PersonalSets, _ViewModel.SharedSets, _ViewModel.NetworkSets}
                    For Each setItem In If(setsList?.Items, New List(Of FavouritesSetListItem))
                        _SetsComboBox.Items.Add(New ComboBoxItem With {.Content = $"{setItem.Title} ({setItem.SetType})", .Tag = setItem})
                    Next
                Next
            End If
            _ShowingModel = False
            ShowCurrentSet()
        End Sub

        Private Sub ShowCurrentSet()
            Dim current = _ViewModel?.CurrentSet
            _ShowingModel = True
            _SetsComboBox.SelectedItem = _SetsComboBox.Items.Cast(Of ComboBoxItem).FirstOrDefault(
                Function(i) current IsNot Nothing AndAlso DirectCast(i.Tag, FavouritesSetListItem).SetType = current.SetType AndAlso DirectCast(i.Tag, FavouritesSetListItem).Title = current.Title)
            _ShowingModel = False

            _SlotsPanel.Children.Clear()
            For Each favourite In If(current?.FavouritesList, New List(Of FavouriteItemViewModel))
                Dim slotButton As New Button With {
                    .Content = $"{favourite.FavouriteIndex}: {If(favourite.MediaId <> 0, favourite.MediaId, favourite.ItemReference)}",
                    .IsEnabled = favourite.MediaId <> 0 OrElse favourite.ItemReference <> 0,
                    .MinWidth = 60, .Margin = New Thickness(2)}
                Dim cueItem As New MenuItem With {.Header = "Cue"}
                AddHandler slotButton.Click, Sub() RunAsync(Function() _ViewModel.PlayFavouriteAsync(favourite, FavouritesPreferences.PlayModeEnum.Default, False))
                AddHandler cueItem.Click, Sub() RunAsync(Function() _ViewModel.CueFavouriteAsync(favourite, FavouritesPreferences.PlayModeEnum.Default, False))
                slotButton.ContextMenu = New ContextMenu
                slotButton.ContextMenu.Items.Add(cueItem)
                _SlotsPanel.Children.Add(slotButton)
            Next
        End Sub

        Private Sub _SetsComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles _SetsComboBox.SelectionChanged
            Dim chosen = TryCast(_SetsComboBox.SelectedItem, ComboBoxItem)
            If _ShowingModel OrElse chosen Is Nothing Then Return
            RunAsync(Function() _ViewModel.SelectSetAsync(DirectCast(chosen.Tag, FavouritesSetListItem)))
        End Sub

        Private Sub _RefreshButton_Click(sender As Object, e As RoutedEventArgs) Handles _RefreshButton.Click
            _ViewModel?.Refresh()
        End Sub

        ''' <summary>
        ''' A request the server can't carry out (it went away, say) is shown, not thrown.
        ''' </summary>
        Private Async Sub RunAsync(request As Func(Of Task))
            Try
                Await request()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Favourites", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI.SmartInfo

    Public Class SmartInfoView
        Inherits System.Windows.Controls.Control

        Public Property TilePreferences As SmartInfoTilePreferences
        Public Property CurrentUser As MyriadUser
        Public Property DatabaseSettings As DatabaseSettings
        Public Property StationSettings As StationSettings
        Public Property SmartInfo As SmartInfoItem
        Public Property SmartInfoWeatherReport As Weather.WeatherReport
        Public Property SmartInfoTrafficReport As Traffic.TrafficReport
        Public Property SmartInfoCustomTab1Report As SmartInfoCustomTabReport
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI.Splits

    Public Class AdvertBreakViewModel
        Public ReadOnly Property AdvertBreak As AdvertBreak
        Public ReadOnly Property BackColor As System.Drawing.Color?
        Public ReadOnly Property TextColor As System.Drawing.Color?
        Public Property MediaPlayer As MediaPlayerBase

        Public Sub New(advertBreak As AdvertBreak, backColor As System.Drawing.Color?, textColor As System.Drawing.Color?)
            Me.AdvertBreak = advertBreak
            Me.BackColor = backColor
            Me.TextColor = textColor
        End Sub
    End Class

End Namespace
