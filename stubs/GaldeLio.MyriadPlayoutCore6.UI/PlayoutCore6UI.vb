' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6.UI assembly (not available here): only the
' types and members the project uses. The views are plain controls that keep what they are given
' and have no look of their own.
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

    Public Class ClockView
        Inherits System.Windows.Controls.Control

        Public Sub StartTile()
        End Sub
    End Class

    Public Class DashboardView
        Inherits System.Windows.Controls.Control

        Public Property ViewModel As DashboardViewModel
        Public Property ShowPictures As Boolean
        Public Property StationId As Integer
    End Class

    Public Class AudioMonitorView
        Inherits System.Windows.Controls.Control

        Public Property AudioMonitor As AudioMonitorBase
        Public Property ViewModel As AudioMonitorViewModel
    End Class

    Public Class FavouritesSetView
        Inherits System.Windows.Controls.Control

        Public Property TilePreferences As FavouritesTilePreferences
        Public Property ViewModel As FavouritesModel
        Public Property StationId As Integer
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
