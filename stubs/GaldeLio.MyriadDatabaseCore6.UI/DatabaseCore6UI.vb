' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6.UI assembly (not available here): only the
' types and members the project uses. The mini players view has the plainest working look, built
' in code; the media player view models hold no WPF type, so the connection code that builds them
' runs anywhere.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI

    Public Class DbCoreUIShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As Common6.DebugConfig)
        End Sub
    End Class

    Public Class MediaPlayerViewModel
        Public ReadOnly Property MediaPlayer As MediaPlayerBase

        Public Sub New(player As MediaPlayerBase, preferences As PlayerPreferences)
            MediaPlayer = player
        End Sub
    End Class

    Public Class MediaPlayersViewModel
        Public ReadOnly Property Players As New ObservableCollection(Of MediaPlayerViewModel)
    End Class

    Public Class LogItemViewModel
        ''' <summary>
        ''' Colours for items made from now on; the application sets them from its theme.
        ''' </summary>
        Public Shared Property DefaultBackColor As System.Windows.Media.Color
        Public Shared Property DefaultTextColor As System.Windows.Media.Color

        Public ReadOnly Property LogItem As LogItem

        Public Sub New(item As LogItem)
            LogItem = item
        End Sub
    End Class

    ''' <summary>
    ''' Lists the players of the MediaPlayersViewModel that is its DataContext: each player's media id
    ''' or log reference, whether it plays and, where CurrentUser's player preferences ask for it,
    ''' its volume as it changes.
    ''' </summary>
    Public Class MiniMediaPlayersView
        Inherits ItemsControl

        Public Property CurrentUser As MyriadUser

        Public Sub New()
            ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(WrapPanel)))
            SetBinding(ItemsSourceProperty, New Binding(NameOf(MediaPlayersViewModel.Players)))
        End Sub

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            Dim player = DirectCast(item, MediaPlayerViewModel).MediaPlayer
            Dim playerPanel As New StackPanel With {.Margin = New Thickness(4, 2, 4, 2)}
            playerPanel.Children.Add(New TextBlock With {
                .Text = $"{If(player.MediaId <> 0, $"Media {player.MediaId}", $"Log {player.LogReference}")}, {If(player.State.IsPlaying, "playing", "not playing")}"})
            Dim preferences = CurrentUser?.Preferences?.Players
            If preferences IsNot Nothing AndAlso (preferences.ShowCurrentVolumeMiniPlayers OrElse preferences.ShowLargeCurrentVolumeMiniPlayers) Then
                Dim volume As New TextBlock
                If preferences.ShowLargeCurrentVolumeMiniPlayers Then volume.FontSize = 2 * FontSize
                volume.SetBinding(TextBlock.TextProperty, New Binding(NameOf(player.CurrentVolume)) With {.Source = player, .StringFormat = "{0:0}%"})
                playerPanel.Children.Add(volume)
            End If
            DirectCast(element, ContentPresenter).Content = playerPanel
        End Sub
    End Class

End Namespace
