' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not available here): only the
' members the project uses. A media player here plays no audio: it holds its state and volume,
' and a fade really moves the volume to its target over the fade's duration.
Imports System.ComponentModel
Imports System.Windows

Namespace GaldeLio.MyriadMediaEngineCore6

    Public Class MediaPlayerState
        Public Property IsPlaying As Boolean
        Public Property HasContent As Boolean
        Public Property PlayedTimeActual As TimeSpan
    End Class

    Public Class MediaPlayerBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property MediaId As Integer
        Public Property LogReference As Integer
        Public Property IsFadeOutClosing As Boolean

        Private _CurrentVolume As Single = 100
        ''' <summary>
        ''' Percent, 0 to 100.
        ''' </summary>
        Public Property CurrentVolume As Single
            Get
                Return _CurrentVolume
            End Get
            Set(value As Single)
                _CurrentVolume = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentVolume)))
            End Set
        End Property
        Public Property State As New MediaPlayerState

        ''' <summary>
        ''' Moves the volume to the target in ten even steps across the duration.
        ''' </summary>
        Public Async Function FadeToAsync(position As TimeSpan, duration As TimeSpan, volume As Single) As Task
            Const FADE_STEPS As Integer = 10
            Dim startVolume = CurrentVolume
            For fadeStep As Integer = 1 To FADE_STEPS
                Await Task.Delay(TimeSpan.FromTicks(duration.Ticks \ FADE_STEPS))
                CurrentVolume = startVolume + (volume - startVolume) * fadeStep / FADE_STEPS
            Next
        End Function
    End Class

    Public Class MediaPlayers
        ''' <summary>
        ''' Players by their id.
        ''' </summary>
        Public ReadOnly Property Players As IDictionary(Of Integer, MediaPlayerBase) = New Concurrent.ConcurrentDictionary(Of Integer, MediaPlayerBase)
    End Class

    ''' <summary>
    ''' The media engine of a playout server, as seen by a connected client.
    ''' </summary>
    Public Class RemoteMediaEngine
        Public ReadOnly Property RemoteMediaPlayers As MediaPlayers

        Public Sub New(players As MediaPlayers)
            RemoteMediaPlayers = players
        End Sub
    End Class

    Public Class MediaItem
        ''' <summary>
        ''' Colours for items made from now on; the application sets them from its theme.
        ''' </summary>
        Public Shared Property DefaultBackColor As Object
        Public Shared Property DefaultTextColor As Object
    End Class

    Public Class MediaEngCoreShared
        Public Enum MyriadVersionEnum
            Myriad5
            Myriad6
        End Enum

        ''' <summary>
        ''' A folder per version and profile under the user's local application data, for example
        ''' "...\GaldeLio\v6\Profiles\Profile1".
        ''' </summary>
        Public Shared Function GetMyriadLocalFilesDirectory(profileName As String, version As MyriadVersionEnum) As String
            Dim versionFolder As String = If(version = MyriadVersionEnum.Myriad5, "v5", "v6")
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", versionFolder, "Profiles", profileName)
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.UI

    Public Class MediaEngCoreUIShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As Common6.DebugConfig)
        End Sub

        ''' <summary>
        ''' Theme colours for windows of other libraries: a plain stand-in, windows keep their own look.
        ''' </summary>
        Public Shared Sub SetWindowColors(window As Window)
        End Sub
    End Class

End Namespace
