' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6.UI assembly (not available here): only the
' types and members the project uses. The view is a plain control with no look of its own; the
' media player view models hold no WPF type, so the connection code that builds them runs anywhere.
Imports System.Collections.ObjectModel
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

    Public Class MiniMediaPlayersView
        Inherits System.Windows.Controls.Control

        Public Property CurrentUser As MyriadUser
    End Class

End Namespace
