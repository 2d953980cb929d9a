' Stand-in for the maker's GaldeLio.MyriadCore6 and GaldeLio.MyriadDatabaseCore6 libraries (not
' available here): only the types and members the project uses, as plain data holders. No WPF type
' is used, so connection and favourites code runs where WPF does not.

Namespace GaldeLio.MyriadCore6.Connections.Responses
    ''' <summary>
    ''' Disconnected is the zero value: any other state counts as connected or connecting.
    ''' </summary>
    Public Enum ConnectionStateEnum
        Disconnected = 0
        Connecting
        Connected
        NotConnected
        Rejected
    End Enum
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Public Class StationInfo
        Public Property StationId As Integer
        Public Property StationName As String
    End Class

    Public Class StationSettings
        Public Property SplitAdvertBackColor As System.Drawing.Color
        Public Property SplitAdvertTextColor As System.Drawing.Color
    End Class

    Public Class DatabaseSettings
    End Class

    Public Class PlayerPreferences
        Public Property ShowWaveForm As Boolean
        Public Property ShowCurrentVolumeMiniPlayers As Boolean
        Public Property ShowLargeCurrentVolumeMiniPlayers As Boolean
    End Class

    Public Class Preferences
        Public Property Players As New PlayerPreferences
    End Class

    Public Class MyriadUser
        Public Property Preferences As Preferences
    End Class

    Public Class DbCoreShared
        Public Enum FavouritesTypeEnum
            Personal
            [Shared]
            Jukebox
        End Enum
    End Class

    Public Class MyriadUpdateSettings
        Public Property Settings As New Common6.Updates.UpdatesSettings
        Public Property IsSettingsConfigured As Boolean
    End Class

    Public Enum CurrencyEnum
        GBP
    End Enum

    ''' <summary>
    ''' One item of the playout log.
    ''' </summary>
    Public Class LogItem
        Public Property Reference As Integer
        Public Property Title As String
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Stations
    Public Class StationEnablerCodeInfo
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AdvertBreaks
    Public Class AdvertBreak
        Public Property ParentLogReference As Integer
        Public Property ReferenceDateTimeUtc As Date
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo
    Public Class SmartInfoItem
    End Class

    Public Class SmartInfoTilePreferences
    End Class

    Public Class SmartInfoCustomTabReport
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo.Weather
    Public Class WeatherReport
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo.Traffic
    Public Class TrafficReport
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.My.Resources
    Public Class RemoteResources
        Public Shared ReadOnly Property ItemOnValueText As String = "{0} on {1}"
    End Class
End Namespace
